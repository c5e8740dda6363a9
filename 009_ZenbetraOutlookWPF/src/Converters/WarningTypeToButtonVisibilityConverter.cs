/*
 * Maps a WarningMessageBoxContext to the visibility of one of two buttons. The converter parameter
 * "add" or "send" picks the button. The result depends on the context's Type string and, for
 * unlisted types on the add button, on its AddEnabled flag. Any other value or parameter yields
 * Collapsed, and a thrown exception is logged while the value held so far is returned.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using Zenbetra.Outlook.WPF.ViewModels;

namespace Zenbetra.Outlook.WPF.Converters
{
    public class WarningTypeToButtonVisibilityConverter : BaseConverter, IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Collapsed is the result for every path that sets nothing: a non-context value, a
            // parameter other than "add" or "send", or an exception raised before a case assigns.
            Visibility visible = Visibility.Collapsed;

            try
            {

                // The `as` cast gives null for a non-string parameter, which then matches neither
                // branch.
                var param = parameter as string;
                if (value is WarningMessageBoxContext context)
                {
                    if (param == "add")
                    {
                        // Case labels match exactly and are case-sensitive, so "block" would fall
                        // to default. For example, Type "spoof" shows the add button, but under
                        // "send" it hides that button.
                        switch (context.Type)
                        {
                            case "Block":
                                visible = Visibility.Collapsed;
                                break;
                            case "spoof":
                                visible = Visibility.Visible;
                                break;
                            case "rule_builder":
                                visible = Visibility.Collapsed;
                                break;
                            case "Recheck":
                                visible = Visibility.Visible;
                                break;
                            case "Recheck_offline":
                                visible = Visibility.Visible;
                                break;
                            default:
                                // Only types not listed above consult AddEnabled. For example, an
                                // unlisted Type with AddEnabled false is Collapsed for "add" but
                                // Visible for "send".
                                if (context.AddEnabled)
                                {
                                    visible = Visibility.Visible;
                                }
                                else
                                {
                                    visible = Visibility.Collapsed;
                                }
                                break;
                        }
                    }
                    // This is a separate if rather than an else, but the parameter can equal only
                    // one string, so at most one switch runs.
                    if (param == "send")
                    {
                        switch (context.Type)
                        {
                            case "Block":
                                visible = Visibility.Collapsed;
                                break;
                            case "spoof":
                                visible = Visibility.Collapsed;
                                break;
                            case "rule_builder":
                                visible = Visibility.Collapsed;
                                break;
                            case "Recheck":
                                visible = Visibility.Visible;
                                break;
                            case "Recheck_offline":
                                visible = Visibility.Visible;
                                break;
                            // Any unlisted type, including a null Type, shows the send button.
                            default:
                                visible = Visibility.Visible;
                                break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // The exception is swallowed, so the binding still receives a Visibility instead
                // of failing.
                Logger.Instance.Error(e, "An error while trying to convert the warning type to a visibility value.");
            }

            return visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}

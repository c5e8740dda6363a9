/*
 * Validates the justification a user gives in a warning dialog and copies the outcome into that
 * dialog's AddSendButtonEnabled flag. Validate expects a BindingExpression whose DataItem is a
 * WarningMessageBoxContext, and reads Justification, ShowJustification, PresetJustificationOptions
 * and SelectedIndex from it. If a justification is required but blank and there is no preset list,
 * validation fails at once. With a preset list, a usable entry must be chosen, and if that entry
 * has a ValidationRegex the typed text must match it. Any other value, or a DataItem of another
 * type, passes without touching a context.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Windows.Controls;
using System.Windows.Data;
using Zenbetra.Outlook.WPF.ViewModels;

namespace Zenbetra.Outlook.WPF.Validation
{
    public class RegexValidationRule : ValidationRule
    {
        /// <summary>
        /// Matches the -1 that WarningMessageBoxContext holds in SelectedIndex before any entry is
        /// picked.
        /// </summary>
        public const int NotSelectedAny = -1;
        public const int SingleEntry = 1;

        // Methods
        public RegexValidationRule()
        {
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            bool status = true;
            WarningMessageBoxContext warningMessageBoxItem = null;

            try
            {
                string evalParam = string.Empty;
                Models.PresetJustifications.PresetJustificationEntry selectedJustificationOption = null;

                // The rule reads the whole bound object, not the raw text, so a value of any other
                // type leaves warningMessageBoxItem null and the result valid.
                if (value is BindingExpression myBinding)
                {
                    warningMessageBoxItem = myBinding.DataItem as WarningMessageBoxContext;
                    if (warningMessageBoxItem != null)
                    {
                        evalParam = warningMessageBoxItem.Justification;
                    }
                }

                // Typed text is the only source when no presets exist, so a required blank
                // justification fails here. The finally block still runs and disables the send
                // button, because status was set to false before the return.
                if (warningMessageBoxItem != null && warningMessageBoxItem.ShowJustification &&
                    string.IsNullOrWhiteSpace(evalParam))
                {
                    if (warningMessageBoxItem.PresetJustificationOptions == null ||
                        warningMessageBoxItem.PresetJustificationOptions.Count <= 0)
                    {
                        status = false;
                        return new ValidationResult(status, "No characters found.");
                    }
                }

                if ((warningMessageBoxItem != null) && (warningMessageBoxItem.PresetJustificationOptions != null) &&
                    (warningMessageBoxItem.PresetJustificationOptions.Count > 0))
                {
                    // Example: one entry with an empty Preset and SelectedIndex -1 counts as
                    // chosen. If that entry's Preset were non-empty it is cleared here, and
                    // validation fails until the user picks it.
                    if ((warningMessageBoxItem.PresetJustificationOptions.Count == SingleEntry) &&
                        (warningMessageBoxItem.SelectedIndex == NotSelectedAny))
                    {
                        // Case where only one item is defined in the dropdown must validate without it being selected by the user
                        selectedJustificationOption = warningMessageBoxItem.PresetJustificationOptions[0];

                        if (!string.IsNullOrWhiteSpace(selectedJustificationOption.Preset))
                        {
                            // Only single entries without "title/item" info must validate
                            selectedJustificationOption = null;
                        }
                    }
                    else if (warningMessageBoxItem.SelectedIndex >= 0)
                    {
                        // All the other scenarios
                        selectedJustificationOption = warningMessageBoxItem.PresetJustificationOptions[warningMessageBoxItem.SelectedIndex];
                    }
                    else
                    {
                        selectedJustificationOption = null;
                    }

                    if (selectedJustificationOption == null)
                    {
                        // Case where user didn't pick anything from dropdown list
                        status = false;
                    }
                    else if (!string.IsNullOrWhiteSpace(selectedJustificationOption.ValidationRegex) &&
                             !IsRegexMatches(evalParam, selectedJustificationOption.ValidationRegex))
                    {
                        // Case where dropdown list requires validation and it fails => Regex
                        status = false;
                    }
                }
            }
            catch (Exception e)
            {
                // Any non-graceful exit of the algorithm
                Logger.Instance.Error(e, "An exception was thrown while running a rule validation mechanism.");
                status = false;
                // A SelectedIndex past the end of PresetJustificationOptions lands here and gives
                // a failed result whose message carries the exception text.
                return new ValidationResult(status, $"Illegal characters or {e.Message}");
            }
            finally
            {
                // This block runs on every exit, including both early returns, so the button
                // follows status; dialogs that don't require a justification keep their own flag.
                if ((warningMessageBoxItem != null) && warningMessageBoxItem.ShowJustification)
                {
                    if (warningMessageBoxItem.AddSendButtonEnabled != status)
                    {
                        warningMessageBoxItem.AddSendButtonEnabled = status;
                    }
                }
            }
            
            return new ValidationResult(status, string.Empty);
        }

        /// <summary>
        /// Returns false both on a non-match and on any exception Regex.IsMatch raises, such as an
        /// invalid pattern or null content, so a broken regex fails validation instead of
        /// propagating.
        /// </summary>
        private static bool IsRegexMatches(string content, string validationRegex)
        {
            try
            {
                if (Regex.IsMatch(content, validationRegex))
                {
                    return true;
                }
            }
            catch (Exception e)
            {
                Logger.Instance.Error(e, $"An exception was thrown while checking whether a string corresponds to the provided regular expression.");
            }

            return false;
        }
    }
}

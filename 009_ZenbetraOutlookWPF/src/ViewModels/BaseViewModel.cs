using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Documents;

namespace Zenbetra.Outlook.WPF.ViewModels
{
    /// <summary>
    /// Base of the view models: change notification and the helpers their commands share.
    /// </summary>
    public class BaseViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Loads the RTF into a flow document and returns its text. Invalid RTF is logged and
        /// gives an empty string.
        /// </summary>
        protected string RtfToPlainText(string rtf)
        {
            try
            {
                var document = new FlowDocument();
                var range = new TextRange(document.ContentStart, document.ContentEnd);
                using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(rtf)))
                {
                    range.Load(ms, DataFormats.Rtf);
                }
                return range.Text;
            }
            catch (Exception e)
            {
                Logger.Instance.Error(e, "An exception was thrown while converting RTF to plain text.");
            }
            return string.Empty;
        }

        /// <summary>
        /// Closes the window handed in as the command parameter. Anything else is left alone.
        /// </summary>
        protected void TryCloseWindow(object param, string caller)
        {
            try
            {
                (param as Window)?.Close();
            }
            catch (Exception e)
            {
                Logger.Instance.Error(e, $"An exception was thrown while closing the window in {caller}.");
            }
        }
    }
}

/*
 * Data context for a pop-up progress bar; it holds only an icon string and raises a change
 * notification whenever the icon is replaced.
 */
namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class PopUpProgressBarContext : BaseViewModel
    {
        private string _icon;

        public PopUpProgressBarContext(string icon)
        {
            this.Icon = icon;
        }

        public string Icon
        {
            get { return _icon; }
            set
            {
                _icon = value;
                RaisePropertyChanged("Icon");
            }
        }
    }
}

/*
 * Overview page of the support form; it keeps the owning SupportFormVM and exposes a command that
 * starts a connection test through that form's ConnectionCallback.
 */
using System.Windows.Input;

namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class OverviewVM : BaseViewModel
    {
        private SupportFormVM _currentMain;

        public SupportFormVM CurrentMain
        {
            get { return _currentMain; }
            set { _currentMain = value; }
        }

        public OverviewVM(SupportFormVM supportFormVM)
        {
            this.CurrentMain = supportFormVM;
        }

        public ICommand RunConnecttionTest
        {
            get
            {
                return new RelayCommand(p =>
                {
                    // ConnectionCallback must be assigned on the form before this runs.
                    CurrentMain.ConnectionCallback.RunConnectionTest();
                });
            }
        }

    }
}

/*
 * Report-submission page of the support form. Its commands write the user's choices into the
 * shared SupportData of the owning SupportFormVM, or navigate back to a new overview page.
 */
using System.Windows.Input;


namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class SubmitReportVM : BaseViewModel
    {
        private SupportFormVM _currentMain;

        public SupportFormVM CurrentMain
        {
            get { return _currentMain; }
            set { _currentMain = value; }
        }

        public SubmitReportVM(SupportFormVM supportFormVM)
        {
            this.CurrentMain = supportFormVM;
        }

        public ICommand ReturnOverviewCommand
        {
            get
            {
                return new RelayCommand(p => CurrentMain.CurrentViewModel = new OverviewVM(CurrentMain)); 
            }
        }

        public ICommand SelectIssueOccurencyCommand
        {
            get
            {
                // The command parameter must be a string or null; any other type throws
                // InvalidCastException.
                return new RelayCommand(p => CurrentMain.SupportData.IssueOccurency = (string)p);
            }
        }

        public ICommand IsIssueReproducibleCommand
        {
            get
            {
                return new RelayCommand(p => CurrentMain.SupportData.IsIssueReproducible = (string)p);
            }
        }

    }
}

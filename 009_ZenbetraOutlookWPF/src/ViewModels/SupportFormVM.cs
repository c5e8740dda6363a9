/*
 * Root view model of the support form. It owns the shared SupportFormData, the two callbacks
 * supplied by the host, and the page currently shown, which starts as an OverviewVM. ReportIssue
 * switches to a SubmitReportVM, and the child pages switch back. SubmitReport hands SupportData to
 * DoReportCallback when the data reports itself valid, and otherwise asks the same callback to
 * show a message.
 */
using System;
using System.Windows.Input;
using Zenbetra.Outlook.WPF.Models;

namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class SupportFormVM : BaseViewModel
    {
        private BaseViewModel _CurrentViewModel;
        private SupportFormData _SupportData;
        private ISubmitReport _DoReportCallback;
        private IConnectionTest _ConnectionCallback;
        
        public BaseViewModel CurrentViewModel 
        {
            get { return _CurrentViewModel; }
            set
            {
                // IsSubmitReportView is computed from this field, so its notification is raised
                // here along with CurrentViewModel's.
                this._CurrentViewModel = value;
                RaisePropertyChanged("CurrentViewModel");
                RaisePropertyChanged("IsSubmitReportView");
            }

        }

        public SupportFormData SupportData 
        {
            get { return _SupportData; }
            set
            {
                _SupportData = value;
                RaisePropertyChanged("SupportData");
            }

        }

        /// <summary>
        /// The constructor sets neither callback and neither setter raises a notification; both
        /// must be assigned before the commands that use them run.
        /// </summary>
        public ISubmitReport DoReportCallback
        {
            get { return _DoReportCallback; }
            set
            {
                _DoReportCallback = value;
            }
        }

        public IConnectionTest ConnectionCallback
        {
            get { return _ConnectionCallback; }
            set
            {
                _ConnectionCallback = value;
            }
        }

        public bool IsSubmitReportView
        {
            get {
                return this._CurrentViewModel is SubmitReportVM;
            }
        }

        public int YearLabel
        {
            get
            {
                // Read from the local clock on each access, with no change notification.
                return DateTime.Now.Year;
            }
        }

        public SupportFormVM()
        {
            SupportData = new SupportFormData();
            CurrentViewModel = new OverviewVM(this);
        }

        public ICommand ReportIssue
        {
            get {
                // Each run creates a new SubmitReportVM; the entered data lives in SupportData,
                // not in the page.
                return new RelayCommand(p => CurrentViewModel = new SubmitReportVM(this)); 
            }

        }

        public ICommand SubmitReport
        {
            get {
                return new RelayCommand(p =>
                {
                    if (SupportData.IsValid)
                    {
                        DoReportCallback.DoReport(SupportData);
                    }else
                    {
                        DoReportCallback.ShowZenbetraMessageBox(
                            "Please make sure all the required information has been filled in."
                        );
                    }
                });
            }

        }


    }
}

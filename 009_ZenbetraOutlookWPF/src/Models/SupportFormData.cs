/*
 * Holds the diagnostic details and the user-entered issue report for a support request. WPF
 * bindings are kept current through INotifyPropertyChanged, and fields are validated one by one
 * through IDataErrorInfo. The setters for the folder and email counts and for the three connection
 * statuses also raise a change for the computed IsDataLoaded flag. The issue-report setters do the
 * same for IsValid, so bound controls re-read those flags whenever an input changes. The indexer
 * reports a message for each empty required field, mirroring the six checks IsValid combines, and
 * ToString flattens everything, including RegistryData, into a framed text block.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Text;

namespace Zenbetra.Outlook.WPF.Models
{
    /// <summary>
    /// A bindable model whose computed flags have no backing fields, so their notifications must be
    /// raised by the setters of the values they depend on.
    /// </summary>
    public class SupportFormData : INotifyPropertyChanged, IDataErrorInfo
    {
        private string _AddinVersion;
        private string _OutlookVersion;
        private string _ProfileName;
        private string _ProfileSize;
        private string _FoldersCount;
        private string _EmailsCount;        
        private string _ConnectionMode;
        /// <summary>
        /// These nullable statuses use null to mean not yet known, and IsDataLoaded stays false
        /// until the Zenbetra, Exchange and Internet statuses are each set to true or false.
        /// </summary>
        private bool ? _ZenbetraConnectionStatus;
        private bool? _ExchangeConnectionStatus;
        private bool? _InternetConnectionStatus;
        private bool? _ProxyDetected;
        private DateTime ? _IssueDate;
        private string _IssueHour;
        private string _IssueMinute;
        private string _IssueOccurency;
        private string _IsIssueReproducible;
        

        Dictionary<string, string> errorCollection = new Dictionary<string, string>();

        public SupportFormData()
        {

        }

        public string AddinVersion
        {
            get
            {
                return _AddinVersion;
            }
            set
            {
                _AddinVersion = value;
                NotifyPropertyChanged();
            }
        }
        
        public string OutlookVersion
        {
            get
            {
                return _OutlookVersion;
            }
            set
            {
                _OutlookVersion = value;
                NotifyPropertyChanged();
            }
        }

        public string ProfileName
        {
            get
            {
                return _ProfileName;
            }
            set
            {
                _ProfileName = value;
                NotifyPropertyChanged();
            }
        }
        public string ProfileSize
        {
            get
            {
                return _ProfileSize;
            }
            set
            {
                _ProfileSize = value;
                NotifyPropertyChanged();
            }
        }

        public string FoldersCount
        {
            get
            {
                return _FoldersCount;
            }
            set
            {
                _FoldersCount = value;
                NotifyPropertyChanged();
                // IsDataLoaded has no setter, so a bound control refreshes it only when a property
                // it reads raises its name as well.
                NotifyPropertyChanged("IsDataLoaded");
            }
        }

        public string EmailsCount
        {
            get
            {
                return _EmailsCount;
            }
            set
            {
                _EmailsCount = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsDataLoaded");
            }
        }


        /// <summary>
        /// ConnectionMode is not part of IsDataLoaded, so its setter raises only its own change.
        /// </summary>
        public string ConnectionMode
        {
            get
            {
                return _ConnectionMode;
            }
            set
            {
                _ConnectionMode = value;
                NotifyPropertyChanged();
            }
        }

        public bool? ZenbetraConnectionStatus
        {
            get
            {
                return _ZenbetraConnectionStatus;
            }
            set
            {
                _ZenbetraConnectionStatus = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsDataLoaded");
            }
        }

        public bool? ExchangeConnectionStatus
        {
            get
            {
                return _ExchangeConnectionStatus;
            }
            set
            {
                _ExchangeConnectionStatus = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsDataLoaded");
            }
        }


        public bool? InternetConnectionStatus
        {
            get
            {
                return _InternetConnectionStatus;
            }
            set
            {
                _InternetConnectionStatus = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsDataLoaded");
            }
        }


        /// <summary>
        /// ProxyDetected is also outside IsDataLoaded, so a null here does not block that flag.
        /// </summary>
        public bool? ProxyDetected
        {
            get
            {
                return _ProxyDetected;
            }
            set
            {
                _ProxyDetected = value;
                NotifyPropertyChanged();
            }
        }


        public DateTime? IssueDate
        {
            get
            {
                return _IssueDate;
            }
            set
            {
                _IssueDate = value;
                NotifyPropertyChanged();
                // IsValid reads IssueDate, so a control enabled by IsValid is re-evaluated as soon
                // as the date is picked or cleared.
                NotifyPropertyChanged("IsValid");
            }
        }
        public string IssueHour
        {
            get
            {
                return _IssueHour;
            }
            set
            {
                _IssueHour = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsValid");
            }
        }
       
        public string IssueMinute
        {
            get
            {
                return _IssueMinute;
            }
            set
            {
                _IssueMinute = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsValid");
            }
        }

        /// <summary>
        /// Description feeds both IsValid and the indexer, and each of them calls Trim on it, so
        /// the value is expected to be non-null.
        /// </summary>
        public string Description
        {
            get
            {
                return _Description;
            }
            set
            {
                _Description = value;               
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsValid");
            }
        }

        public string IssueOccurency
        {
            get
            {
                return _IssueOccurency;
            }
            set
            {
                _IssueOccurency = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsValid");
            }
        }

        public string IsIssueReproducible
        {
            get
            {
                return _IsIssueReproducible;
            }
            set
            {
                _IsIssueReproducible = value;
                NotifyPropertyChanged();
                NotifyPropertyChanged("IsValid");
            }
        }

        /// <summary>
        /// All six report fields must be filled for this to be true. Description is checked after
        /// trimming, so a value of "   " becomes "" and fails. An unset IssueDate or an empty hour,
        /// minute, occurrence or reproducibility choice also returns false.
        /// </summary>
        public bool IsValid {
            get
            {
                return IssueDate != null
                    && !string.IsNullOrEmpty(IssueHour)
                    && !string.IsNullOrEmpty(IssueMinute)
                    && !string.IsNullOrEmpty(Description.Trim())
                    && !string.IsNullOrEmpty(IsIssueReproducible)                    
                    && !string.IsNullOrEmpty(IssueOccurency);
            }
        }

       

        /// <summary>
        /// True once both counts are non-empty and the three connection statuses are non-null.
        /// ProfileName, ProfileSize and ProxyDetected are not consulted.
        /// </summary>
        public bool IsDataLoaded
        {
            get
            {
                return !string.IsNullOrEmpty(FoldersCount)
                    && !string.IsNullOrEmpty(EmailsCount)
                    && ZenbetraConnectionStatus  != null
                    && ExchangeConnectionStatus != null
                    && InternetConnectionStatus != null;
            }
        }


        /// <summary>
        /// Starting as an empty string rather than null lets IsValid and the indexer call
        /// Description.Trim() before the user has typed anything.
        /// </summary>
        private string _Description = string.Empty;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// When called with no argument, CallerMemberName supplies the calling setter's property
        /// name. The computed flags are passed as explicit strings because they have no setter of
        /// their own. The null check skips raising the event when no handler is attached.
        /// </summary>
        private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }


        /// <summary>
        /// Builds a plain-text report framed by asterisk lines, with one labelled line per value.
        /// Nullable booleans print as True, False or an empty string when null.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            sb.AppendLine();
            sb.AppendLine("*************************************************************");
            sb.AppendLine();

            sb.AppendLine("Outlook Version = " + this.OutlookVersion);

            sb.AppendLine("Addin Version = " + this.AddinVersion);

            sb.AppendLine("Profile Name = " + this.ProfileName);

            sb.AppendLine("Profile size = " + this.ProfileSize);

            sb.AppendLine("Folders count = " + this.FoldersCount);

            sb.AppendLine("Items count = " + this.EmailsCount);

            sb.AppendLine("Exchange Connection Status = " + this.ExchangeConnectionStatus.ToString());
            sb.AppendLine("Internet Connection Status = " + this.InternetConnectionStatus.ToString());
            sb.AppendLine("Zenbetra Connection Status = " + this.ZenbetraConnectionStatus.ToString());

            sb.AppendLine("Proxy Detected = " + this.ProxyDetected.ToString());

            sb.AppendLine("Connection mode = " + this.ConnectionMode);
                                   

            // IssueDate.Value throws InvalidOperationException when no date is set, so this method
            // needs IssueDate to be assigned first, as it is whenever IsValid is true.
            sb.AppendLine("Issue date - " + this.IssueDate.Value.ToShortDateString());        

            // Hour and minute are joined as entered, so "9" and "5" produce "9:5" with no zero
            // padding.
            sb.AppendLine("Issue Time (UTC) - " + this.IssueHour + ":" + this.IssueMinute);

            sb.AppendLine("Issue Occurency - " + this.IssueOccurency);            

            sb.AppendLine("Is the issue reproducible = " + this.IsIssueReproducible);


            sb.AppendLine("Description = " + this.Description);

            // Starting the registry text on a new line keeps its contents out of the label line.
            sb.AppendLine("Registry Data = " + Environment.NewLine + RegistryData);
            sb.AppendLine();
            sb.AppendLine("*************************************************************");
            sb.AppendLine();

            return sb.ToString();
        }


        public string RegistryData { get; set; }

        public string Error { get; }

        /// <summary>
        /// IDataErrorInfo indexer that WPF queries with a bound property name. A non-empty return
        /// marks that field invalid and supplies the message to show. The empty string returned at
        /// the end means no error.
        /// </summary>
        public string this[string columnName]
        {
            get
            {
                // Only the six issue-report fields are validated, and any other property name
                // falls through to an empty string.
                switch (columnName)
                {
                    case "IssueDate":
                        if (this.IssueDate == null)
                        {
                            return "Please enter a valid date.";
                        }                       

                        break;

                    case "IssueHour":
                        // IssueHour and IssueMinute return the same time message, so either part
                        // being empty flags the time as invalid.
                        if (string.IsNullOrEmpty(this.IssueHour))
                        {
                            return "Please enter a valid time.";
                        }                       

                        break;

                    case "IssueMinute":
                        if (string.IsNullOrEmpty(this.IssueMinute))
                        {
                            return "Please enter a valid time.";
                        }

                        break;
                    case "Description":
                        // Trimming first means a whitespace-only description is rejected, the same
                        // way IsValid treats it.
                        if (string.IsNullOrEmpty(this.Description.Trim()))
                        {
                            return "Please enter a description.";
                        }

                        break;                   

                    case "IsIssueReproducible":
                        if (string.IsNullOrEmpty(this.IsIssueReproducible))
                        {
                            return "Please select an option.";
                        }

                        break;                    

                    case "IssueOccurency":
                        if (string.IsNullOrEmpty(this.IssueOccurency))
                        {
                            return "Please select an option.";
                        }
                        break;
                }

                // Reached for valid values and for unknown column names, and treated by WPF as no
                // error.
                return String.Empty;
            }
        }
    }
}

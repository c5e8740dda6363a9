/*
 * View model behind the warning, block, guardian and spoof dialogs. The constructor fills the
 * summary and detailed texts from a message dictionary and copies the preset justification list.
 * The Yes, Add and No commands record a UserSelection string and close the window, while
 * MoreDetailedCommand swaps between the summary and detailed texts. SelectedIndex and
 * Justification hold the user's justification, with the text kept per preset entry.
 * RegexValidationRule reads these and writes AddSendButtonEnabled back, and UserSelection and
 * GetJustificationString then carry the dialog's outcome.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using Zenbetra.Outlook.WPF.Models.PresetJustifications;


namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class WarningMessageBoxContext : BaseViewModel
    {
        #region Properties

        /// <summary>
        /// True while MoreDetailedCommand is showing the detailed texts.
        /// </summary>
        bool _isDetailedMessageShown = false;
        /// <summary>
        /// Justification text the user typed, keyed by the preset index it was typed under, so
        /// switching entries brings back earlier input.
        /// </summary>
        readonly Dictionary<int, string> _commentsLeft = new Dictionary<int, string>();
        /// <summary>
        /// -1 means no preset is chosen; the SelectedIndex setter never sets it back to a negative
        /// value.
        /// </summary>
        int _selectedIndex = -1;

        /// <summary>
        /// _activeMessage is what Message returns. _message keeps the constructor's summary text so
        /// MoreDetailedCommand can restore it after the detailed view.
        /// </summary>
        string _activeMessage;
        string _message;
        string _detailedMessage;
        string _plainTextMessage;
        /// <summary>
        /// Snapshot of the first PlainTextMessage. It is restored when leaving the detailed view,
        /// because the PlainTextMessage property is overwritten while that view is shown.
        /// </summary>
        string _originalPlainTextMessage;
        string _detailedplainTextMessage;
        string _type;
        string _title;
        string _UserSelection = string.Empty;
        string _Justification = string.Empty;
        string _validationMessage = string.Empty;
        bool _addEnabled;
        bool _showJustification;
        /// <summary>
        /// Remembers whether the justification area was showing when the detailed view hid it, so
        /// returning to the summary can show it again.
        /// </summary>
        bool _ToBeVisible;
        bool _showOverride;
        bool _useRtfMarkup;
        string _icon;
        string _rightIcon;
        bool _RequestOverridden;
        string _hyperlinkText;
        bool _addSendButtonEnabled;
        ObservableCollection<PresetJustificationEntry> _presetJustifications;

        public WarningMessageBoxContext(
            Dictionary<string, string> messagesDict,
            string type,
            string title,
            bool addEnabled,
            bool showJustification,
            List<PresetJustificationEntry> presetJustificationOptions,
            bool showOverride,
            string icon,
            string rightIcon,
            bool useRtfMarkup = false)
        {
            // Only the exact lower-case "guardian" gets two line breaks and the prompt appended,
            // while ResponseNoCommand compares types ignoring case. All four dictionary keys must
            // exist, or the indexer throws KeyNotFoundException.
            if (type == "guardian")
            { 
                this._message = this._activeMessage = messagesDict["AlertMessage"] + System.Environment.NewLine + System.Environment.NewLine + "Please select what you would have clicked on...";
            }
            else
            {
                this._activeMessage = this._message = messagesDict["AlertMessage"];
            }
            this.DetailedMessage = messagesDict["AlertDetailedMessage"];

            this.PlainTextMessage = messagesDict["AlertPlaintextMessage"];
            this._originalPlainTextMessage = this.PlainTextMessage;
            this.DetailedPlainTextMessage = messagesDict["AlertDetailedPlaintextMessage"];

            this.Type = type;
            this.Title = title;
            this.AddEnabled = addEnabled;
            this.ShowJustification = showJustification;
            this.ShowOverride = showOverride;
            this.UseRtfMarkup = useRtfMarkup;
            this.RightIcon = rightIcon;
            this.Icon = icon;

            // When a justification is required, the send button starts disabled until
            // RegexValidationRule reports a valid result.
            this.AddSendButtonEnabled = !this.ShowJustification;

            this._isDetailedMessageShown = false;
            this._hyperlinkText = "Why has Zenbetra flagged this email?";

            // The list is copied into a new collection; a null list makes the ObservableCollection
            // constructor throw ArgumentNullException.
            this._presetJustifications = new ObservableCollection<PresetJustificationEntry>(presetJustificationOptions);
        }

        public string HyperlinkText
        {
            get { return _hyperlinkText; }
            set
            {
                _hyperlinkText = value;
                RaisePropertyChanged("HyperlinkText");
            }
        }

        /// <summary>
        /// The response commands set this to "Yes", "Add", "Ok" or "No"; it starts empty.
        /// </summary>
        public string UserSelection
        {
            get { return _UserSelection; }
            set
            {
                _UserSelection = value;
                RaisePropertyChanged("UserSelection");
            }
        }

        /// <summary>
        /// Bound text of the justification box. RegexValidationRule validates this value, and the
        /// SelectedIndex setter swaps it per preset entry.
        /// </summary>
        public string Justification
        {
            get { return _Justification; }
            set
            {
                _Justification = value;
                RaisePropertyChanged("Justification");
            }
        }

        public bool RequestOverridden
        {
            get { return _RequestOverridden; }
            set
            {
                _RequestOverridden = value;
                RaisePropertyChanged("RequestOverridden");
            }
        }

        /// <summary>
        /// The setter changes only the displayed text; _message is left as it was, so the summary
        /// can be restored.
        /// </summary>
        public string Message
        {
            get { return _activeMessage; }
            set
            {
                _activeMessage = value;
                RaisePropertyChanged("Message");
            }
        }
        
        public string DetailedMessage
        {
            get { return _detailedMessage; }
            set
            {
                _detailedMessage = value;
                RaisePropertyChanged("DetailedMessage");
            }
        }

        public string PlainTextMessage
        {
            get { return _plainTextMessage; }
            set
            {
                _plainTextMessage = value;
                RaisePropertyChanged("PlainTextMessage");
            }
        }
        
        public string DetailedPlainTextMessage
        {
            get { return _detailedplainTextMessage; }
            set
            {
                _detailedplainTextMessage = value;
                RaisePropertyChanged("DetailedPlainTextMessage");
            }
        }
        
        public string Type
        {
            get { return _type; }
            set
            {
                _type = value;
                RaisePropertyChanged("Type");
            }
        }

        public string Title
        {
            get { return _title; }
            set
            {
                _title = value;
                RaisePropertyChanged("Title");
            }
        }

        public bool AddEnabled
        {
            get { return _addEnabled; }
            set
            {
                _addEnabled = value;
                RaisePropertyChanged("AddEnabled");
            }
        }

        /// <summary>
        /// MoreDetailedCommand turns this off and on. RegexValidationRule only updates the send
        /// button while it is true.
        /// </summary>
        public bool ShowJustification
        {
            get { return _showJustification; }
            set
            {
                _showJustification = value;
                RaisePropertyChanged("ShowJustification");
            }
        }

        public bool ToBeVisible
        {
            get { return _ToBeVisible; }
            set
            {
                _ToBeVisible = value;
                RaisePropertyChanged("ToBeVisible");
            }
        }

        public bool ShowOverride
        {
            get { return _showOverride; }
            set
            {
                _showOverride = value;
                RaisePropertyChanged("ShowOverride");
            }
        }

        public bool UseRtfMarkup
        {
            get { return _useRtfMarkup; }
            set
            {
                _useRtfMarkup = value;
                RaisePropertyChanged("UseRtfMarkup");
            }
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

        public string RightIcon
        {
            get { return _rightIcon; }
            set
            {
                _rightIcon = value;
                RaisePropertyChanged("RightIcon");
            }
        }

        /// <summary>
        /// The setter accepts null; RegexValidationRule, IsMatchDetected and GetJustificationString
        /// each check for null before indexing.
        /// </summary>
        public ObservableCollection<PresetJustificationEntry> PresetJustificationOptions
        {
            get
            {
                return _presetJustifications;
            }
            set
            {
                _presetJustifications = value;
                RaisePropertyChanged("PresetJustificationOptions");
            }
        }

        /// <summary>
        /// Raises a notification only on a real change, since RegexValidationRule writes this on
        /// its validation passes.
        /// </summary>
        public bool AddSendButtonEnabled
        {
            get
            {
                return _addSendButtonEnabled;
            }
            set
            {
                if (_addSendButtonEnabled != value)
                {
                    _addSendButtonEnabled = value;
                    RaisePropertyChanged(nameof(this.AddSendButtonEnabled));
                }
            }
        }

        public int MaxRichTextBoxHeight
        {
            // Setting the maximum height of the 'Message' richtextbox control to 1/3 of screen height
            get
            {
                int height = 300;
                try
                {
                    // Example: a primary screen 1080 units tall gives 360, and 1024 gives 341.33,
                    // which Convert.ToInt32 rounds to 341. 300 is returned only if this
                    // calculation throws.
                    height = Convert.ToInt32(SystemParameters.PrimaryScreenHeight / 3);
                }
                catch (Exception e)
                {
                    Logger.Instance.Error(e, $"An error while callculating the max height of the rich text box control.");
                }
                return height;
            }
        }

        /// <summary>
        /// Fallback used by CloseWindow when no window is passed; it must be set for parameterless
        /// closes.
        /// </summary>
        public Action CloseAction { get; set; }

        public ICommand ResponseYesCommand
        {
            get {
                return new RelayCommand(p =>
                {
                    try
                    {
                        // UserSelection is set before closing, so it is already in place when the
                        // window goes away.
                        this.UserSelection = "Yes";
                        this.CloseWindow(p);
                    }
                    catch (Exception e)
                    {
                        Logger.Instance.Error(e, $"An exception was thrown while executing the Send command.");
                    }
                }); 
            }
        }

        /// <summary>
        /// Method that closes the window when a user presses one of the buttons on a block,
        /// guardian or warning window.
        /// </summary>
        /// <param name="commandParameter"></param>
        public void CloseWindow(object commandParameter)
        {
            // A null parameter casts to null and falls back to CloseAction. A parameter of any
            // other type throws InvalidCastException, which the calling commands catch and log,
            // leaving the window open.
            var windowControlInstance = (WarningMessageBox)commandParameter;
            if (windowControlInstance != null)
            {
                windowControlInstance.Close();
            }
            else
            {
                // falling back to default closing mechanism
                this.CloseAction.Invoke();
            }
        }
        
        public ICommand ResponseAddCommand
        {
            get {
                return new RelayCommand(p =>
                {
                    try
                    {
                        // Same pattern as the Yes command, with the value "Add".
                        this.UserSelection = "Add";
                        this.CloseWindow(p);
                    }
                    catch (Exception e)
                    {
                        Logger.Instance.Error(e, $"An exception was thrown while executing the Add & Send command.");
                    }
                });
            }

        }

        public ICommand ResponseNoCommand
        {
            get {
                return new RelayCommand(p =>
                {
                    try
                    {
                        // Block and spoof dialogs, matched ignoring case, report this button as
                        // "Ok"; every other type reports "No".
                        if ((this.Type.Equals("block", StringComparison.InvariantCultureIgnoreCase)) ||
                            (this.Type.Equals("spoof", StringComparison.InvariantCultureIgnoreCase)))
                        {
                            this.UserSelection = "Ok";
                        }
                        else
                        {
                            this.UserSelection = "No";
                        }
                        this.CloseWindow(p);
                    }
                    catch (Exception e)
                    {
                        Logger.Instance.Error(e, $"An exception was thrown while executing the Cancel command.");
                    }
                });
            }

        }

        public ICommand MoreDetailedCommand
        {
            get {
                return new RelayCommand(p =>
                {
                    try
                    {
                        var window = (WarningMessageBox)p;
                        // Returning to the summary restores the constructor texts and the link
                        // caption, and shows the justification area again only if it was visible
                        // when the detailed view opened.
                        if (this._isDetailedMessageShown)
                        {
                            this.Message = this._message;
                            this.PlainTextMessage = this._originalPlainTextMessage;
                            this.HyperlinkText = "Why has Zenbetra flagged this email?";

                            this._isDetailedMessageShown = !this._isDetailedMessageShown;
                            if (ToBeVisible == true)
                            {
                                ShowJustification = true;
                            }
                        }
                        else
                        {
                            // Opening the detailed view hides the justification area and keeps its
                            // earlier visibility in ToBeVisible. Example: with ShowJustification
                            // true, ToBeVisible becomes true and ShowJustification false; on
                            // return, ShowJustification goes back to true.
                            this.Message = this._detailedMessage;
                            this.PlainTextMessage = this._detailedplainTextMessage;
                            this.HyperlinkText = "Return";

                            this._isDetailedMessageShown = !this._isDetailedMessageShown;

                            if (ShowJustification == true)
                            {
                                ToBeVisible = true;
                                ShowJustification = false;
                            }
                            else
                            {
                                ToBeVisible = false;
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        Logger.Instance.Error(e, $"An exception was thrown while executing the navigate event of hyperlink.");
                    }
                });
            }

        }

        public int SelectedIndex
        {
            get
            {
                return _selectedIndex;
            }
            set
            {
                // Negative values and re-selecting the current index are ignored. So SelectedIndex
                // can't be cleared once set, and no text is swapped without a real change.
                if (value < 0 || _selectedIndex == value)
                {
                    // May be a user made a mistake or DataGridView release the memory
                    // however, it would be better to cache all existed values, instead of 
                    // check every a selection.
                    return;
                }

                var preSelectedIndex = _selectedIndex;
                _selectedIndex = value;
                RaisePropertyChanged("SelectedIndex");

                try
                {
                    // Only non-blank text is saved, under the previous index, which is -1 for the
                    // first choice. Example: pick 0, type "abc", pick 1: _commentsLeft[0] becomes
                    // "abc" and the box clears. Pick 0 again and "abc" returns.
                    if (ShowJustification && !string.IsNullOrWhiteSpace(Justification))
                    {
                        if (_commentsLeft.ContainsKey(preSelectedIndex))
                        {
                            _commentsLeft[preSelectedIndex] = Justification;
                        }
                        else
                        {
                            _commentsLeft.Add(preSelectedIndex, Justification);
                        }
                    }

                    if (_commentsLeft.ContainsKey(value))
                    {
                        Justification = _commentsLeft[value];
                    }
                    else
                    {
                        Justification = string.Empty;
                    }
                }
                catch (Exception e)
                {
                    Logger.Instance.Error(e, $"An exception was thrown while saving the entered data for an item selected.");
                }
            }
        }

        // per https://docs.microsoft.com/dotnet/api/system.text.regularexpressions.regex.ismatch?view=net-5.0
        private bool IsMatchDetected
        {
            // True unless the selected preset has a ValidationRegex that non-blank Justification
            // fails to match; in that case the preset's ValidationMessage is stored in
            // _validationMessage. Blank text passes here. Any exception, such as an invalid
            // pattern or an index past the list, is logged and leaves the result true.
            get
            {
                bool flag = true;
                try
                {
                    if ((PresetJustificationOptions != null) && (PresetJustificationOptions.Count > 0) && 
                        (SelectedIndex >= 0))
                    {
                        var currentRule = PresetJustificationOptions[SelectedIndex];

                        if ((currentRule != null) && !string.IsNullOrWhiteSpace(currentRule.ValidationRegex))
                        {
                            if (!string.IsNullOrWhiteSpace(Justification))
                            {
                                if (!Regex.IsMatch(Justification, currentRule.ValidationRegex))
                                {
                                    flag = false;
                                    _validationMessage = currentRule.ValidationMessage;
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Logger.Instance.Error(e, $"An exception was thrown while checking a regular expression.");
                }
                return flag;
            }
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Returns the justification to report: the typed text when present, otherwise the Preset
        /// of the selected entry, otherwise an empty string, which is also the result when
        /// ShowJustification is false. Example: blank text with SelectedIndex 2 returns
        /// PresetJustificationOptions[2].Preset.
        /// </summary>
        public string GetJustificationString()
        {
            try
            {
                if (ShowJustification)
                {
                    // Case 1: Simple text area
                    if (!string.IsNullOrWhiteSpace(Justification))
                    {
                        return Justification;
                    }
                    // Case 2: Simple dropdown
                    else if ((PresetJustificationOptions != null) && 
                             (PresetJustificationOptions.Count > 0) &&
                             (SelectedIndex >= 0))
                    {
                        return PresetJustificationOptions[SelectedIndex].Preset;
                    }
                }
            }
            catch (Exception e)
            {
                // An index past the end of the list lands here and yields an empty string.
                Logger.Instance.Error(e, $"An exception was thrown while checking a regular expression.");
            }

            return string.Empty;
        }

        #endregion

    }
}

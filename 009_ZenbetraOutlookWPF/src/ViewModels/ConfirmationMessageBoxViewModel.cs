/*
 * Backs a two-button confirmation dialog. Callers set the texts, RtfMessage and Buttons, call
 * Initialize, and read Result once a button command has run. Initialize fills default captions and
 * decides which MessageBoxResult each button yields. The Yes and No commands store that result,
 * run the optional callback and close the window through TryCloseWindow. A command run before
 * Initialize reports MessageBoxResult.None, the enum's default.
 */
using System;
using System.Windows;
using System.Windows.Input;
using Zenbetra.Outlook.WPF.Enums;

namespace Zenbetra.Outlook.WPF.ViewModels
{
    public class ConfirmationMessageBoxViewModel : BaseViewModel
    {
        #region Properties

        /// <summary>
        /// Set only by Initialize; the matching command copies it into Result.
        /// </summary>
        private MessageBoxResult _yesButtonResult;
        private MessageBoxResult _noButtonResult;

        /// <summary>
        /// These plain auto-properties raise no change notification, so values need to be in place
        /// before Initialize and before the view reads them.
        /// </summary>
        public string Icon { get; set; }
        public string Title { get; set; }
        public string RtfMessage { get; set; }
        public string PlainTextMessage { get; set; }

        // Command info for the Yes button
        public string YesCommandText { get; set; }
        public ICommand YesCommand { get; set; }
        public Action YesCommandAction { get; set; }
        public ButtonStyleEnum YesCommandButtonStyle { get; set; }

        // Command info for the No button
        public string NoCommandText { get; set; }
        public ICommand NoCommand { get; set; }
        public Action NoCommandAction { get; set; }
        public ButtonStyleEnum NoCommandButtonStyle { get; set; }
        public Visibility NoCommandVisibility { get; set; }
        public bool NoCommandIsCancel { get; set; }

        // Internal configuration of the control
        public MessageBoxButton Buttons { get; set; }

        // Outputs
        public MessageBoxResult Result { get; set; }

        #endregion

        /// <summary>
        /// The defaults give a Yes/No dialog whose No button acts as cancel; callers can override
        /// any of them before Initialize.
        /// </summary>
        public ConfirmationMessageBoxViewModel()
        {
            Buttons = MessageBoxButton.YesNo;
            NoCommandIsCancel = true;
            YesCommandButtonStyle = ButtonStyleEnum.FullRedButtonStyle;
            NoCommandButtonStyle = ButtonStyleEnum.FullBlueButtonStyle;

            this.YesCommand = new RelayCommand(OnExecuteYesCommand);
            this.NoCommand = new RelayCommand(OnExecuteNoCommand);
        }

        public void Initialize()
        {
            // PlainTextMessage is derived only here, so later changes to RtfMessage are not
            // reflected in it.
            PlainTextMessage = RtfToPlainText(RtfMessage);

            switch (Buttons)
            {
                // OK shows a single button: No is collapsed and no longer acts as cancel, and its
                // result becomes None.
                case MessageBoxButton.OK:
                    {
                        if (string.IsNullOrWhiteSpace(YesCommandText))
                        {
                            YesCommandText = "OK";
                        }

                        this.NoCommandVisibility = Visibility.Collapsed;
                        this.NoCommandIsCancel = false;

                        _yesButtonResult = MessageBoxResult.OK;
                        _noButtonResult = MessageBoxResult.None;
                        break;
                    }
                // YesNoCancel is handled like YesNo: there are only two buttons, so
                // MessageBoxResult.Cancel is never produced for it.
                case MessageBoxButton.YesNo:
                case MessageBoxButton.YesNoCancel:
                    {
                        if (string.IsNullOrWhiteSpace(YesCommandText))
                        {
                            YesCommandText = "Yes";
                        }
                        if (string.IsNullOrWhiteSpace(NoCommandText))
                        {
                            NoCommandText = "No";
                        }

                        _yesButtonResult = MessageBoxResult.Yes;
                        _noButtonResult = MessageBoxResult.No;
                        break;
                    }
                case MessageBoxButton.OKCancel:
                    {
                        if (string.IsNullOrWhiteSpace(YesCommandText))
                        {
                            YesCommandText = "OK";
                        }
                        if (string.IsNullOrWhiteSpace(NoCommandText))
                        {
                            NoCommandText = "Cancel";
                        }

                        _yesButtonResult = MessageBoxResult.OK;
                        _noButtonResult = MessageBoxResult.Cancel;
                        break;
                    }
            }
        }

        private void OnExecuteYesCommand(object param)
        {
            // Result is set before the callback runs, so the callback can read which button was
            // pressed; the window is closed last.
            this.Result = this._yesButtonResult;
            this.YesCommandAction?.Invoke();
            this.TryCloseWindow(param, nameof(this.OnExecuteYesCommand));
        }

        private void OnExecuteNoCommand(object param)
        {
            // Same order as the Yes command, using the No result.
            this.Result = this._noButtonResult;
            this.NoCommandAction?.Invoke();
            this.TryCloseWindow(param, nameof(this.OnExecuteNoCommand));
        }
    }
}

using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Navigation;

namespace Zenbetra.Outlook.WPF
{
    /// <summary>
    /// Interaction logic for SimpleProgressWindow.xaml
    /// </summary>
    public partial class SimpleProgressWindow : Window
    {
        private bool IsClosing { get; set; }

        public SimpleProgressWindow()
        {
            InitializeComponent();
            progressBar.Value = 0;
            IsClosing = false;
        }

        /// <summary>
        /// Same fake fill as in AnimatedProgressWindow. It ends at 100 or after closing starts,
        /// once the current delay finishes.
        /// </summary>
        public async void UpdateProgressAutomaticallyAsync()
        {
            var currentProgress = 0;
            await Task.Delay(TimeSpan.FromMilliseconds(500));
            while (currentProgress < 100 && IsClosing == false)
            {
                // wait a second before generating another progress value
                await Task.Delay(TimeSpan.FromSeconds(1));

                // generate a new progress value that slows down as we approach 100%
                currentProgress += GenerateProgressIncrement(100, currentProgress);

                // ensure we never cross the 100% mark
                if (currentProgress > 100)
                    currentProgress = 100;

                // update the progress bar
                progressBar.Value = currentProgress;
            }
        }

        /// <summary>
        /// At 0 this gives 50 ± 12 (38..61, upper bound exclusive). At 99 it gives exactly 1, so
        /// the bar reaches 100 and the loop exits.
        /// </summary>
        private int GenerateProgressIncrement(int limit, int currentProgress)
        {
            var random = new Random();

            // jump 1/2 of the way to 100% each time
            var increment = (limit - currentProgress + 1) / 2;

            // but add some randomness so it doesn't look so predicatable
            var subIncrement = increment / 4;
            return increment + random.Next(-subIncrement, subIncrement);
        }

        /// <summary>
        /// Alt+F4 comes in as Key.System/SystemKey F4. Handling it blocks closing from the
        /// keyboard.
        /// </summary>
        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.LeftAlt || e.Key == Key.RightAlt)
            {
                e.Handled = true;
            }
            if (e.Key == Key.System && e.SystemKey == Key.F4)
            {
                e.Handled = true;
            }
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                Process.Start(e.Uri.AbsoluteUri);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Signals the fill loop to stop.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            IsClosing = true;
            base.OnClosing(e);
        }
    }
}

using System;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Navigation;

namespace Zenbetra.Outlook.WPF
{
    /// <summary>
    /// Interaction logic for AnimatedProgressWindow.xaml
    /// </summary>
    public partial class AnimatedProgressWindow : Window
    {
        private bool IsClosing { get; set; }

        public AnimatedProgressWindow()
        {
            InitializeComponent();
            progressBar.Value = 0;
            IsClosing = false;
        }

        /// <summary>
        /// Fills the bar on its own for show and does not track real work. It stops at 100 or once
        /// the window starts closing, but only after the pending delay ends.
        /// </summary>
        public async void UpdateProgressAutomaticallyAsync()
        {
            var currentProgress = 0;
            await Task.Delay(TimeSpan.FromMilliseconds(500));
            // Progress always rises, because each step adds at least increment - subIncrement,
            // which is above zero while below 100. So the loop always ends.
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
        /// Moves about half of what is left, give or take a quarter. At 0 the increment is (100 - 0
        /// + 1) / 2 = 50 and subIncrement is 12, giving 38..61, since Next's upper bound is
        /// exclusive. At 99 it is 1 with no jitter, so it lands on 100.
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
        /// Alt+F4 arrives as Key.System with SystemKey F4. Marking it handled keeps the keyboard
        /// from closing the window. Plain Alt is swallowed as well.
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
        /// Lets the progress loop see the close and stop updating the bar.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            IsClosing = true;
            base.OnClosing(e);
        }
    }
}

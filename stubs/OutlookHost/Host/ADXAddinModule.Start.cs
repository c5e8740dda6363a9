// Stands in for what Outlook's message loop does for an add-in's WPF dispatcher: on Windows the dispatcher
// of the host's UI thread is a window that the host's loop pumps, so the add-in's DispatcherTimers tick
// there. Mono's dispatcher runs only inside its own frames, so a module made on a thread with a WinForms
// loop (the host's UI thread) has that loop run the dispatcher's queued work every 50 ms.
using System;
using System.Threading;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;

namespace AddinExpress.MSO
{
    public partial class ADXAddinModule
    {
        private readonly Timer _dispatcherPump = PumpDispatcher();

        private static Timer PumpDispatcher()
        {
            if (!(SynchronizationContext.Current is WindowsFormsSynchronizationContext))
            {
                return null;
            }
            const string windowsBase = ", WindowsBase, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35";
            var dispatcherType = Type.GetType("System.Windows.Threading.Dispatcher" + windowsBase, true);
            var frameType = Type.GetType("System.Windows.Threading.DispatcherFrame" + windowsBase, true);
            var background = Enum.Parse(Type.GetType("System.Windows.Threading.DispatcherPriority" + windowsBase, true), "Background");
            dynamic dispatcher = dispatcherType.GetProperty("CurrentDispatcher").GetValue(null);
            var pushFrame = dispatcherType.GetMethod("PushFrame");
            var pump = new Timer { Interval = 50 };
            pump.Tick += (sender, e) =>
            {
                // One frame that ends once the work queued before it has run.
                dynamic frame = Activator.CreateInstance(frameType);
                dispatcher.BeginInvoke((dynamic)background, new Action(() => frame.Continue = false));
                pushFrame.Invoke(null, new object[] { frame });
            };
            pump.Start();
            return pump;
        }
    }
}

using System;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace Ost2.Tests
{
    /// <summary>
    /// One UI thread for the whole test run. Mono posts every WindowsFormsSynchronizationContext callback
    /// (a BackgroundWorker's completion, for one) to the thread that first made such a context, so forms shown
    /// from several threads in turn would wait forever: show them through <see cref="Run"/>.
    /// </summary>
    internal static class UiThread
    {
        private static readonly Control Marshaller = Start();

        private static Control Start()
        {
            Control control = null;
            ManualResetEvent ready = new ManualResetEvent(false);
            Thread thread = new Thread(() =>
            {
                SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
                control = new Control();
                control.CreateControl();
                ready.Set();
                Application.Run();
            }) { IsBackground = true };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            ready.WaitOne();
            return control;
        }

        /// <summary>Runs the action on the UI thread and waits for it (a minute at most).</summary>
        public static void Run(Action action)
        {
            Exception error = null;
            ManualResetEvent done = new ManualResetEvent(false);
            Marshaller.BeginInvoke((MethodInvoker)(() =>
            {
                try
                {
                    action();
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                finally
                {
                    done.Set();
                }
            }));
            Assert.True(done.WaitOne(60000), "the UI thread did not finish");
            if (error != null)
            {
                ExceptionDispatchInfo.Capture(error).Throw();
            }
        }
    }
}

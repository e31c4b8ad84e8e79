using System;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Windows.Forms;

namespace Tests.Shared
{
    // One window thread for a test run: the windows under test live on it, as in the programs that open them;
    // the tests hand it work and wait.
    static class WindowThread
    {
        private static readonly Form Pump;

        static WindowThread()
        {
            Form pump = null;
            ExceptionDispatchInfo failed = null;
            var ready = new ManualResetEvent(false);
            var thread = new Thread(() =>
            {
                // A window that can't be made fails the tests that use the thread, rather than leaving them waiting.
                try
                {
                    pump = new Form();
                    IntPtr handle = pump.Handle;
                }
                catch (Exception e) { failed = ExceptionDispatchInfo.Capture(e); }
                finally { ready.Set(); }
                if (failed == null)
                    Application.Run();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.IsBackground = true;
            thread.Start();
            ready.WaitOne();
            if (failed != null)
                failed.Throw();
            Pump = pump;
        }

        public static T Run<T>(Func<T> work) { return (T)Pump.Invoke(work); }
        public static void Run(Action work) { Pump.Invoke(work); }
        public static IAsyncResult Post(Action work) { return Pump.BeginInvoke(work); }

        // Waits (on the test's thread) until the window thread finds what is looked for.
        public static T WaitFor<T>(Func<T> find) where T : class
        {
            for (int i = 0; i < 200; i++)
            {
                T found = Run(find);
                if (found != null)
                    return found;
                Thread.Sleep(50);
            }
            throw new TimeoutException();
        }
    }
}

/*
 * Shows the splash window on a dedicated STA thread with its own dispatcher loop, and forwards
 * progress and text updates to it. Show(true) starts that thread, waits until the window exists
 * and stores it in splashScreen; Show(false) shuts that dispatcher down and clears the field. Each
 * setter returns at once when no window is stored, and otherwise runs its change synchronously on
 * the splash thread. If that call throws, for example after the window's own close button stopped
 * its dispatcher, the setter closes the splash through Show(false).
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Threading;

namespace com.fenratra.BelteDor.UserControls.FenraTraSplashScreen
{
    public class FenraTraSplashScreenController
    {
        private FenraTraSplashScreen splashScreen;

        /// <summary>
        /// withText and withProgressBar only make those parts visible at start. A status of false
        /// closes the splash instead of showing it.
        /// </summary>
        public void Show(bool status, bool withText = false, bool withProgressBar = false)
        {
            // show
            if (status == true)
            {
                //start a thread to display the splash screen
                ManualResetEventSlim ready = new ManualResetEventSlim(false);
                ThreadStart _showProgressWindow = delegate ()
                {
                    // Installs a dispatcher context for this new thread, so async code started on
                    // it resumes on the same thread.
                    SynchronizationContext.SetSynchronizationContext(
                        new DispatcherSynchronizationContext(Dispatcher.CurrentDispatcher));

                    splashScreen = new FenraTraSplashScreen();

                    if (withText)
                    {
                        splashScreen.Text.Visibility = Visibility.Visible;
                    }

                    if (withProgressBar)
                    {
                        splashScreen.SplashProgressBar.Visibility = Visibility.Visible;
                    }

                    splashScreen.Show();
                    ready.Set();
                    // Processes the window's messages on this thread until its dispatcher is shut
                    // down.
                    Dispatcher.Run();
                };
                Thread t = new Thread(_showProgressWindow);
                // WPF windows need an STA thread. Making it a background thread means it does not
                // keep the process alive if the splash is never closed.
                t.SetApartmentState(ApartmentState.STA);
                t.IsBackground = true;
                t.Start();
                // Returns only once the window exists, so a following close always finds it.
                ready.Wait();
                return;
            }

            // close
            if (splashScreen == null)
                return;

            // Stopping the dispatcher makes Dispatcher.Run return, so the splash thread can
            // finish.
            splashScreen.Dispatcher.InvokeShutdown();
            splashScreen = null;
        }

        public void SetProgressBarCurrent(double Index)
        {
            if (splashScreen == null) return;
            try
            {
                // Invoke blocks until the value is set. The ProgressBar itself keeps Value between
                // Minimum and Maximum.
                splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.SplashProgressBar.Value = Index)); 
            }
            catch
            {
                Show(false);
            }
        }


        public void SetProgressBarMaximum(double Maximum)
        {

            if (splashScreen == null) return;
            try
            {
                splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.SplashProgressBar.Maximum = Maximum)); 
            }
            catch
            {
                Show(false);
            }
        }

        public void SetProgressBarMinimum(double Minimum)
        {

            if (splashScreen == null) return;
            try
            {
                splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.SplashProgressBar.Minimum = Minimum)); 
            }
            catch
            {
                Show(false);
            }
        }

        public void ShowText(bool status)
        {
            if (splashScreen == null) return;
            try
            {
                if (status)
                {
                    splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.Text.Visibility = Visibility.Visible)); 
                }
                else
                {
                    splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.Text.Visibility = Visibility.Collapsed)); 
                }
            }
            catch
            {
                Show(false);
            }
        }

        public void ShowProgressBar(bool status)
        {
            if (splashScreen == null) return;
            try
            {
                if (status)
                {
                    splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.SplashProgressBar.Visibility = Visibility.Visible));
                }
                else
                {
                    splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.SplashProgressBar.Visibility = Visibility.Collapsed)); 
                }
            }
            catch
            {
                Show(false);
            }
        }

        public void SetText(string Text)
        {
            if (splashScreen == null) return;
            try
            {
                splashScreen.Dispatcher.Invoke(new Action(() => splashScreen.Text.Content = Text)); 
            }
            catch
            {
                Show(false);
            }
        }

    }
}

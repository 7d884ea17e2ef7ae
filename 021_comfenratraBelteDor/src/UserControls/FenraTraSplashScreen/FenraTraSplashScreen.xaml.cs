/*
 * Code-behind of the splash window. It shows a title, an optional text line, and a "Working" label
 * whose trailing dots a timer animates every 400 ms. The title, text and text-visibility setters
 * queue their change on the window's dispatcher at background priority, so they can be called from
 * other threads and return at once. The getters read the labels directly, so they must run on the
 * window's thread. The close button shuts that dispatcher down.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace com.fenratra.BelteDor.UserControls.FenraTraSplashScreen
{
    public partial class FenraTraSplashScreen
    {
        const string Loading = "Working";
        private DispatcherTimer splashAnimationTimer;


        public Button WindowCloseButton
        {
            get { return BTN_WND_CLOSE; }
            set { BTN_WND_CLOSE = value; }
        }

        public string SplashScreeTitle
        {
            get
            {
                return MyTitle.Content as string;
            }

            set
            {
                Dispatcher.BeginInvoke(DispatcherPriority.Background,
                    new Action(() => MyTitle.Content = value));
            }

        }

        public string SplashScreenText
        {
            get { return Text.Content as string; }
            set
            {
                Dispatcher.BeginInvoke(DispatcherPriority.Background,
                    new Action(() => Text.Content = value));
            }
        }

        public bool SplashScreenTextVisibility
        {
            set
            {
                if (value)
                {
                    Dispatcher.BeginInvoke(DispatcherPriority.Background,
                        new Action(() => Text.Visibility = Visibility.Visible));
                }
                else
                {
                    Dispatcher.BeginInvoke(DispatcherPriority.Background,
                        new Action(() => Text.Visibility = Visibility.Collapsed));
                }
            }
        }

        public FenraTraSplashScreen()
        {
            InitializeComponent();

            BTN_WND_CLOSE.Visibility = Visibility.Visible; 
            BTN_WND_CLOSE.Click += BTN_WND_CLOSE_Click;

            splashAnimationTimer = new DispatcherTimer();
            splashAnimationTimer.Interval = TimeSpan.FromMilliseconds(400);
            splashAnimationTimer.Tick += splashAnimationTimer_Tick;
            splashAnimationTimer.Start();
        }

        private void BTN_WND_CLOSE_Click(object sender, RoutedEventArgs e)
        {
            // Ends the dispatcher loop of the thread that owns this window. When the window runs
            // on its own thread, as the controller sets it up, that thread's Dispatcher.Run
            // returns.
            Dispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
        }


        void splashAnimationTimer_Tick(object sender, EventArgs e)
        {
            // The dot count is the label length minus the "Working" text. It grows by one up to 6
            // and then wraps to 0, so "Working......" with 6 dots next becomes "Working", and
            // "Working.." becomes "Working...".
            int dots = lblProgress.Content.ToString().Replace(Loading, string.Empty).Length;
            if (dots < 6)
                dots += 1;
            else
                dots = 0;

            lblProgress.Content = Loading.PadRight(Loading.Length + dots, '.');
        }
    }
}

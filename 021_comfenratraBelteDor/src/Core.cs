using System.Windows;
using System.Windows.Controls.Primitives;
using com.fenratra.BelteDor.UserControls.FenraTraSplashScreen;

namespace com.fenratra.BelteDor
{
    /// <summary>
    /// What a suite dialog shares with its controllers: the main window, its status bar, the splash
    /// screen, the framework utilities and the dialog's log.
    /// </summary>
    public class Core
    {
        public Window MainDialog { get; set; }
        public StatusBar StatusBar { get; set; }
        /// <summary>0: no progress updates; 1: every value; 2 to 100: every that percent of the maximum.</summary>
        public int PercentProgressBarIntervall { get; set; }
        /// <summary>False while the dialog's work runs behind the splash screen.</summary>
        public bool AsyncModeDialog { get; set; }
        public FenraTraSplashScreenController SplashScreen { get; set; } = new FenraTraSplashScreenController();
        public SolmeTro.CXPlmUtilities FenraTraUtils { get; set; } = new SolmeTro.CXPlmUtilities();
        public DialogLogWrapper Log { get; set; }

        public void SetSplashProgressBarMaximum(double value) => SplashScreen.SetProgressBarMaximum(value);
        public void SetSplashProgressBarMinimum(double value) => SplashScreen.SetProgressBarMinimum(value);
        public void SetSplashProgressBarCurrent(double value) => SplashScreen.SetProgressBarCurrent(value);
    }

    /// <summary>Kinds of a dialog's messages.</summary>
    public enum FenraTraMessageType
    {
        Info,
        Warning,
        Error
    }

    /// <summary>The suite's message box for its WPF dialogs.</summary>
    public static class FenraTraMessageBox
    {
        public enum PictureArt
        {
            Info,
            Warning,
            Error,
            Question
        }

        public static bool Show(string text, string title, bool withCancel, Window owner, PictureArt picture)
        {
            MessageBoxImage image = picture == PictureArt.Error ? MessageBoxImage.Error
                : picture == PictureArt.Warning ? MessageBoxImage.Warning
                : picture == PictureArt.Question ? MessageBoxImage.Question : MessageBoxImage.Information;
            MessageBoxButton buttons = withCancel ? MessageBoxButton.OKCancel : MessageBoxButton.OK;
            MessageBoxResult result = owner == null ? MessageBox.Show(text, title, buttons, image) : MessageBox.Show(owner, text, title, buttons, image);
            return result == MessageBoxResult.OK;
        }
    }
}

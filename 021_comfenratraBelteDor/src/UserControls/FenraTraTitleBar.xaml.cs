/*
 * Code-behind of a window title bar that starts collapsed. It exposes its label, icon image and
 * close, minimise and maximise buttons as properties, so the hosting window can set the title and
 * icon and wire up the buttons.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>
    /// Interaction logic for FenraTraTitleBar.xaml
    /// </summary>
    public partial class FenraTraTitleBar
    {
        public FenraTraTitleBar()
        {
            InitializeComponent();
            Visibility = Visibility.Collapsed;
        }

        public string Title
        {
            // Returns null when the label has no content, and otherwise the content's string form.
            get { return (LBL_WND.Content != null) ? LBL_WND.Content.ToString() : null; }
            set { LBL_WND.Content = value; }
        }

        public Label TitleLabel
        {
            get { return LBL_WND; }
            // Setting these control properties replaces only the stored field reference, not the
            // element shown in the title bar.
            set { LBL_WND = value; }
        }

        public Button WindowCloseButton
        {
            get { return BTN_WND_CLOSE; }
            set { BTN_WND_CLOSE = value; }
        }

        public Button WindowMinButton
        {
            get { return BTN_WND_MIN; }
            set { BTN_WND_MIN = value; }
        }

        public Button WindowMaxButton
        {
            get { return BTN_WND_MAX; }
            set { BTN_WND_MAX = value; }
        }

        public ImageSource WindowIcon
        {
            get { return IMG_WND.Source; }
            set { IMG_WND.Source = value; }
        }
    }
}

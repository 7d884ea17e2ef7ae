/*
 * Hosts the control strip view and binds it to a FenraTraControlStrip by making that object the
 * DataContext of the inner element named FenraTraControlStrip.
 */
using System.Windows.Controls;


namespace com.fenratra.BelteDor.ControlStrip
{
    public partial class FenraTraUIControlStrip : UserControl
    {
        public FenraTraUIControlStrip()
        {
            InitializeComponent();
        }

        public void SetViewModel(FenraTraControlStrip viewModel)
        {
            this.FenraTraControlStrip.DataContext = viewModel;
        }
    }
}

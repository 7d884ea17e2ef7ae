/*
 * Wraps a WPF ProgressBar control as an IProgressBar. The range and value setters run on the
 * control's own dispatcher synchronously at Background priority, so they can be called from a
 * worker thread. The getters read the control directly.
 */
using com.fenratra.BelteDor.Interfaces;
using System;
using System.Windows.Controls;
using System.Windows.Threading;

namespace com.fenratra.BelteDor.Progressbar
{
    public class ControlsProgressBar : IProgressBar
    {
        private ProgressBar progressBar;

        public double Maximum
        {
            get { return this.progressBar.Maximum; }
            set
            {
                this.progressBar.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                {
                    this.progressBar.Maximum = value;
                }));
            }
        }

        public double Minimum
        {
            get { return this.progressBar.Minimum; }
            set
            {
                this.progressBar.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                {
                    this.progressBar.Minimum = value;
                }));
            }
        }

        public double Current
        {
            get { return this.progressBar.Value; }
            set { this.progressBar.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                {
                    this.progressBar.Value = value;
                })); }
        }

        public ControlsProgressBar(ProgressBar progressBar)
        {
            this.progressBar = progressBar;
        }

        /// <summary>
        /// Does nothing, so the control keeps whatever range, value and indeterminate state it last
        /// had.
        /// </summary>
        public void End()
        {
        }

        public void SetIndeterminateState(bool State)
        {
            // Unlike the setters above, this writes the control without going through its
            // dispatcher, so the caller must already be on its UI thread; ProgressbarController
            // wraps its call in the main dialog's dispatcher.
            this.progressBar.IsIndeterminate = State;
        }
    }
}

/*
 * Shows progress on the window's taskbar button through a TaskbarItemInfo. The range is kept
 * locally because the taskbar only takes a fraction in ProgressValue. Setting Maximum switches the
 * button to the normal progress display, and End or turning off indeterminate mode removes it.
 */
using System.Windows.Shell;

namespace com.fenratra.BelteDor.Progressbar
{
    public class TaskbarItemInfoProgressBar : Interfaces.IProgressBar
    {
        private double maximum;
        private double minimum;
        private TaskbarItemInfo progressBar;

        public TaskbarItemInfoProgressBar(TaskbarItemInfo progressBar)
        {
            this.progressBar = progressBar;
        }

        public double Maximum
        {
            get
            {
                return maximum;

            }
            set
            {
                maximum = value;
                progressBar.ProgressState = TaskbarItemProgressState.Normal;
            }
        }

        public double Minimum
        {
            get
            {
                return minimum;

            }
            set
            {
                minimum = value;
            }
        }

        public double Current
        {
            get
            {
                // This returns the stored fraction, not the value that was last assigned.
                return progressBar.ProgressValue;

            }
            set
            {
                // The value is divided by maximum, not by the span of the range. With a minimum of
                // 0 and a maximum of 200, a value of 50 gives 0.25. Values at or below the minimum
                // show minimum/maximum.
                progressBar.ProgressValue = value > minimum ? value / maximum : minimum / maximum;
            }
        }

        public void End()
        {

            progressBar.ProgressState = TaskbarItemProgressState.None;
        }

        public void SetIndeterminateState(bool State)
        {
            if (State)
            {
                progressBar.ProgressState = TaskbarItemProgressState.Indeterminate;
            }else
            {
                progressBar.ProgressState = TaskbarItemProgressState.None;
            }
        }
    }
}

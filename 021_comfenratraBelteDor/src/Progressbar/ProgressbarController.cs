/*
 * Fans progress updates out to any number of registered IProgressBar targets and keeps the
 * dialog's status bar in step with them. When the dialog is not in async mode, range and value go
 * to the splash screen's progress bar instead, and the registered bars are not touched. Setting
 * Maximum sets how many Current updates are skipped between refreshes, using the dialog's
 * percentage setting; Maximum and Minimum also restart the update count. Current and
 * SetCurrentAsync share that counter. Each one changes the status text and bar visibility and
 * pushes the value to the bars only on updates that pass the throttle.
 */
using com.fenratra.BelteDor.Interfaces;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Shell;
using System.Windows.Threading;

namespace com.fenratra.BelteDor.Progressbar
{
    public class ProgressbarController : IProgressBar
    {
        private double maximum;
        private double minimum;
        private double current;
        /// <summary>
        /// Number of updates between refreshes. The default of 1 refreshes on every update; 0 lets
        /// only the first update after a counter reset through.
        /// </summary>
        private int updateProgressBarIntervall = 1;
        /// <summary>
        /// Created on the first AddProgressBar call; while it is null, most members return without
        /// doing anything.
        /// </summary>
        public List<IProgressBar> bars;
        /// <summary>
        /// Updates counted since the last reset. It is reset to 0 by the Maximum and Minimum
        /// setters and whenever it reaches a nonzero interval.
        /// </summary>
        private int ProgressBarIntervallCounter;
        private CDialogCore dCore;

        public ProgressbarController(CDialogCore dCore)
        {
            this.dCore = dCore;
        }

        /// <summary>
        /// Add ProgressBars
        /// </summary>
        /// <param name="progressBar"></param>
        public void AddProgressBar(IProgressBar progressBar)
        {
            // The list is created lazily, and the same bar can be added more than once.
            if (bars == null) bars = new List<IProgressBar>();

            bars.Add(progressBar);
        }

        /// <summary>
        /// Sets the Indeterminate state of all registered progressbars
        /// </summary>
        /// <param name="State"></param>
        public void SetIndeterminateState(bool State)
        {
            if (bars == null) return;
            foreach (IProgressBar pbar in bars)
            {
                // Each bar's change runs synchronously on the main dialog's dispatcher, so this
                // can be called from a worker thread.
                this.dCore.MainDialog.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                {
                    pbar.SetIndeterminateState(State);
                }));
            }
        }

        /// <summary>
        /// Calculates the intervall between two update events of the progressbars.
        /// </summary>
        /// <param name="ModelCount"></param>
        private void CalculateProgressBarIntervall(double ModelCount)
        {
            // With a setting of 10 and 250 models, the interval is 250*10/100 = 25.
            // Convert.ToInt32 rounds halves to even, so 5 models at 10% gives 0.5 and then 0.
            // Settings above 100 or below 0 leave the previous interval unchanged.
            if (dCore.PercentProgressBarIntervall == 0)
            {
                updateProgressBarIntervall = 0;
                return;
            }
            if (dCore.PercentProgressBarIntervall == 1)
            {
                updateProgressBarIntervall = 1;
                return;
            }
            if (dCore.PercentProgressBarIntervall <= 100 && dCore.PercentProgressBarIntervall > 1)
            {
                updateProgressBarIntervall = System.Convert.ToInt32(ModelCount * dCore.PercentProgressBarIntervall / 100d);
            }

        }

        public double Maximum
        {
            get
            {
                return this.maximum;
            }
            set
            {
                // In non-async mode the value goes to the splash progress bar only. The interval,
                // the counter and the stored maximum are not changed.
                if (!this.dCore.AsyncModeDialog)
                {
                    dCore.SetSplashProgressBarMaximum(value);
                    return;
                }

                // The new maximum is treated as the model count. The interval and the counter are
                // reset even when no bars are registered, but the maximum is stored only when bars
                // exist.
                CalculateProgressBarIntervall(value);
                ProgressBarIntervallCounter = 0;
                if (bars == null) return;

                maximum = value;
                foreach (IProgressBar pbar in bars)
                {

                    pbar.Maximum = value;
                }
            }
        }

        public double Minimum
        {
            get
            {
                return this.minimum;
            }
            set
            {
                if (!this.dCore.AsyncModeDialog)
                {
                    dCore.SetSplashProgressBarMinimum(value);
                    return;
                }
                // Any change to the range restarts the throttle, so the next Current update is
                // drawn.
                ProgressBarIntervallCounter = 0;
                if (bars == null) return;
                minimum = value;
                foreach (IProgressBar pbar in bars)
                {
                    pbar.Minimum = value;
                }
            }
        }

        public double Current
        {
            get
            {
                return this.current;
            }
            set
            {
                //ProzessModeDialog
                if (!this.dCore.AsyncModeDialog)
                {
                    dCore.SetSplashProgressBarCurrent(value);
                    return;
                }
                //Return if no ProgressBar is registered
                if (bars == null) return;

                // Throttle trace with an interval of 25: calls 1 and 25 pass, then the counter
                // resets, so calls 26, 50, 51 and so on pass. With an interval of 1, every call
                // passes. With 0, only the first call after a reset passes.
                current = value;
                ProgressBarIntervallCounter++;

                bool passesThrottle = false;
                if (ProgressBarIntervallCounter == 1)
                {
                    //Always update the first entry
                    passesThrottle = true;
                }
                if (updateProgressBarIntervall == ProgressBarIntervallCounter)
                {
                    passesThrottle = true;
                }
                if (passesThrottle == false) return;

                foreach (IProgressBar pbar in bars)
                {
                    pbar.Current = value;

                    // Status bar item 0 holds the status text and item 1 the bar. At either end of
                    // this bar's range, the text for key NDL0013 is shown and the bar is hidden;
                    // in between, NDL0014 is shown and the bar is visible.
                    if (value == pbar.Maximum)
                    {
                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0013");
                        BAR.Visibility = Visibility.Hidden;

                    }
                    else if (value == pbar.Minimum)
                    {
                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0013");
                        BAR.Visibility = Visibility.Hidden;
                    }
                    else
                    {
                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0014");
                        BAR.Visibility = Visibility.Visible;
                    }


                    // These conditions repeat the throttle test, so every bar that reaches this
                    // point also has its value set again through the main dialog's dispatcher at
                    // Background priority.
                    if (ProgressBarIntervallCounter == 1)
                    {
                        this.dCore.MainDialog.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            pbar.Current = value;
                        }));
                    }
                    else if (updateProgressBarIntervall != 0 && updateProgressBarIntervall == ProgressBarIntervallCounter)
                    {
                        this.dCore.MainDialog.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            pbar.Current = value;
                        }));
                    }

                }
                // The counter is reset only for a nonzero interval. With an interval of 0 it keeps
                // growing, which keeps later updates blocked until Maximum or Minimum is set
                // again.
                if (updateProgressBarIntervall != 0 && updateProgressBarIntervall == ProgressBarIntervallCounter)
                {
                    ProgressBarIntervallCounter = 0;
                }
            }
        }

        /// <summary>
        /// Works like the async path of Current, but it takes the range as arguments and does not
        /// check AsyncModeDialog. It does not store the value in the current field.
        /// </summary>
        public void SetCurrentAsync(double min, double max, double current)
        {
            try
            {
                if (bars == null) return;

                ProgressBarIntervallCounter++;

                bool passesThrottle = false;
                if (ProgressBarIntervallCounter == 1)
                {
                    //Always update the first entry
                    passesThrottle = true;
                }
                if (updateProgressBarIntervall == ProgressBarIntervallCounter)
                {
                    passesThrottle = true;
                }
                if (passesThrottle == false) return;

                foreach (IProgressBar pbar in bars)
                {

                    // The position is compared with the min and max passed in, not with the bar's
                    // own range. Each status bar change runs on that item's own dispatcher, so
                    // this can be called from a worker thread.
                    if (current == max)
                    {

                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0013");
                        }));


                        BAR.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            BAR.Visibility = Visibility.Hidden;
                        }));

                    }
                    else if (current == min)
                    {
                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0013");
                        }));


                        BAR.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            BAR.Visibility = Visibility.Hidden;
                        }));
                    }
                    else
                    {
                        StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                        StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                        STATUS.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0014");
                        }));

                        BAR.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            BAR.Visibility = Visibility.Visible;
                        }));
                    }

                    if (ProgressBarIntervallCounter == 1)
                    {
                        this.dCore.MainDialog.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            pbar.Current = current;
                        }));
                    }
                    else if (updateProgressBarIntervall != 0 && updateProgressBarIntervall == ProgressBarIntervallCounter)
                    {
                        this.dCore.MainDialog.Dispatcher.Invoke(DispatcherPriority.Background, new System.Action(() =>
                        {
                            pbar.Current = current;
                        }));
                    }
                }
                if (updateProgressBarIntervall != 0 && updateProgressBarIntervall == ProgressBarIntervallCounter)
                {
                    ProgressBarIntervallCounter = 0;
                }
            }
            catch (System.Exception e)
            {
                // Any failure, such as the status bar having fewer than two items, is logged if a
                // log exists and is otherwise dropped; the caller never sees it.
                this.dCore.Log?.WriteError(e.ToString());
            }
        }

        /// <summary>
        /// ProgressbarController render the Endstate
        /// <br><c>Visiblity</c>: Hidden</br>
        /// </summary>
        public void End()
        {
            // This sets only the status bar items: the text for key NDL0013 and a hidden bar. The
            // registered bars' own End methods are not called. It runs on the calling thread, with
            // one identical pass per bar.
            if (bars == null) return;
            foreach (IProgressBar pbar in bars)
            {
                StatusBarItem STATUS = this.dCore.StatusBar.Items[0] as StatusBarItem;
                StatusBarItem BAR = this.dCore.StatusBar.Items[1] as StatusBarItem;

                STATUS.Content = dCore.FenraTraUtils.GetMessage("NDL0013");
                BAR.Visibility = Visibility.Hidden;
            }
        }
    }

}

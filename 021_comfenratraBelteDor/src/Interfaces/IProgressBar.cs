namespace com.fenratra.BelteDor.Interfaces
{
    /// <summary>
    /// A progress display that the progress-bar controller drives.
    /// </summary>
    public interface IProgressBar
    {
        double Maximum { get; set; }
        double Minimum { get; set; }
        double Current { get; set; }
        void End();
        void SetIndeterminateState(bool state);
    }
}

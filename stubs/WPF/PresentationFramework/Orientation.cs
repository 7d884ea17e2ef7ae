// Stand-in, for Mono only (which has no WPF), for System.Windows.Controls.Orientation of PresentationFramework.
[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.Windows.Controls
{
    public enum Orientation
    {
        Horizontal = 0,
        Vertical = 1
    }
}

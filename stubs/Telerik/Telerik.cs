// Stand-in for Telerik UI for WPF (a commercial control library that can't be had here):
// the toolbar RadToolBar and the command DelegateCommand, the two types that 021 uses.
using System;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]

namespace Telerik.Windows.Controls
{
    /// <summary>A toolbar: a plain items control laid out in a row.</summary>
    public class RadToolBar : ToolBar
    {
    }

    /// <summary>A command that runs the given action.</summary>
    public class DelegateCommand : ICommand
    {
        private readonly Action<object> execute;

        public DelegateCommand(Action<object> execute)
        {
            this.execute = execute;
        }

        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter) => true;

        public void Execute(object parameter) => execute(parameter);
    }
}

// Stand-in for AutoCAD's ribbon: Autodesk.Windows (AdWindows: ComponentManager, RibbonControl, tabs, panels,
// row panels, buttons, split buttons) and Autodesk.AutoCAD.Ribbon.RibbonServices. The host lists it and
// clicks a button by its id (AcadStandIn.Host.ListRibbon / Click).
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using System.Windows.Media;

namespace Autodesk.Windows
{
    /// <summary>
    /// These are plain data classes with no WPF controls behind them, unlike AdWindows, so tabs,
    /// panels and items are never drawn. ItemInitialized fires only when the host raises it, not as
    /// AutoCAD's ribbon builds its items, and a tab's IsActive only clears the flag on the other
    /// tabs of ComponentManager.Ribbon.
    /// </summary>
    public enum RibbonItemSize { Standard = 0, Large = 1 }

    public class RibbonItem
    {
        public string Id { get; set; }
        public string Text { get; set; }
        public string Description { get; set; }
        public string GroupName { get; set; }
        public bool ShowText { get; set; }
        public bool ShowImage { get; set; }
        public ImageSource Image { get; set; }
        public ImageSource LargeImage { get; set; }
        public RibbonItemSize Size { get; set; }
    }

    public class RibbonItemCollection : Collection<RibbonItem> { }

    public class RibbonCommandItem : RibbonItem
    {
        public ICommand CommandHandler { get; set; }
        public object CommandParameter { get; set; }
    }

    public class RibbonButton : RibbonCommandItem
    {
        public System.Windows.Controls.Orientation Orientation { get; set; }
    }

    public class RibbonListButton : RibbonButton
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
        public RibbonItem Current { get; set; }
    }

    public class RibbonSplitButton : RibbonListButton { }

    public class RibbonRowPanel : RibbonItem
    {
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class RibbonRowBreak : RibbonItem { }
    public class RibbonSeparator : RibbonItem { }

    public class RibbonPanelSource
    {
        public string Title { get; set; }
        public RibbonItemCollection Items { get; } = new RibbonItemCollection();
    }

    public class RibbonPanel
    {
        public RibbonPanelSource Source { get; set; }
    }

    public class RibbonTab
    {
        private bool active;
        public string Title { get; set; }
        public string Id { get; set; }
        public Collection<RibbonPanel> Panels { get; } = new Collection<RibbonPanel>();
        public bool IsActive
        {
            get => active;
            set
            {
                if (value && ComponentManager.Ribbon != null)
                    foreach (RibbonTab t in ComponentManager.Ribbon.Tabs) t.active = false;
                active = value;
            }
        }
    }

    public class RibbonControl
    {
        public Collection<RibbonTab> Tabs { get; } = new Collection<RibbonTab>();
    }

    public class RibbonItemEventArgs : EventArgs
    {
        public RibbonItem Item { get; }
        public RibbonItemEventArgs(RibbonItem item) { Item = item; }
    }

    public static class ComponentManager
    {
        public static RibbonControl Ribbon { get; internal set; }
        public static event EventHandler<RibbonItemEventArgs> ItemInitialized;
        internal static void RaiseItemInitialized(RibbonItem item) => ItemInitialized?.Invoke(Ribbon, new RibbonItemEventArgs(item));
        internal static void ClearHandlers() => ItemInitialized = null;
    }
}

namespace Autodesk.AutoCAD.Ribbon
{
    public class RibbonPaletteSet
    {
        public Autodesk.Windows.RibbonControl RibbonControl => Autodesk.Windows.ComponentManager.Ribbon;
    }

    public static class RibbonServices
    {
        /// <summary>Null until the host has shown its ribbon.</summary>
        public static RibbonPaletteSet RibbonPaletteSet { get; internal set; }
    }
}

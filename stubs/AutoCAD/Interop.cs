// Stand-in for AutoCAD's COM type library (Autodesk.AutoCAD.Interop): the application, its documents and
// menu groups, as 005 and 013 call them; the host's objects implement them (AcadStandIn.ComApplication).
using System.Collections;

namespace Autodesk.AutoCAD.Interop
{
    /// <summary>
    /// Declares only the few members callers use; AutoCAD's own interfaces carry many more, so a
    /// call to any other member does not compile against these.
    /// </summary>
    public delegate void _DAcadApplicationEvents_NewDrawingEventHandler();
    public delegate void _DAcadApplicationEvents_EndSaveEventHandler(string FileName);

    public interface AcadApplication
    {
        bool Visible { get; set; }
        AcadDocuments Documents { get; }
        AcadDocument ActiveDocument { get; set; }
        AcadMenuGroups MenuGroups { get; }
        int HWND { get; }
        string Version { get; }
        void Quit();
        event _DAcadApplicationEvents_NewDrawingEventHandler NewDrawing;
        event _DAcadApplicationEvents_EndSaveEventHandler EndSave;
    }

    public interface AcadDocuments : IEnumerable
    {
        int Count { get; }
        AcadDocument Add(object Template = null);
        AcadDocument Open(string Name, object ReadOnly = null, object Password = null);
    }

    public interface IAcadDocument
    {
        string FullName { get; }
        string Name { get; }
        void SendCommand(string Command);
        void Close(object SaveChanges = null, object FileName = null);
    }

    public interface AcadDocument : IAcadDocument { }

    public interface AcadMenuGroups : IEnumerable
    {
        int Count { get; }
    }
}

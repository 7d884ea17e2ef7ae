// Stand-in for AutoCAD's .NET API: Autodesk.AutoCAD.Runtime (command attribute, flags, extension
// application, exception), Geometry (Point3d, Extents3d), Colors and Windows (document window).
using System;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>
    /// Covers only the Runtime, Geometry, Colors and Windows types that callers touch, with far
    /// fewer members than AutoCAD's. For example, Point3d has no vector arithmetic and no tolerance
    /// comparison, and a Color's index is set directly instead of being fixed by
    /// Color.FromColorIndex as in AutoCAD.
    /// </summary>
    [Flags]
    public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, NoPerspective = 8, NoMultiple = 16, NoTileMode = 32, NoPaperSpace = 64, Session = 0x200000 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public string GlobalName { get; }
        public CommandFlags Flags { get; }
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) { GlobalName = globalName; Flags = flags; }
    }

    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    public enum ErrorStatus { OK = 0, KeyNotFound, FileNotFound, InvalidInput, NotApplicable, WasErased, NoDatabase, FileAccessErr, DuplicateKey, InvalidLayout }

    public class Exception : System.Exception
    {
        public ErrorStatus ErrorStatus { get; }
        public Exception(ErrorStatus status) : base("e" + status) { ErrorStatus = status; }
        public Exception(ErrorStatus status, string message) : base("e" + status + ": " + message) { ErrorStatus = status; }
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    public struct Point3d : IEquatable<Point3d>
    {
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public static Point3d Origin => new Point3d(0, 0, 0);
        public bool Equals(Point3d o) => X == o.X && Y == o.Y && Z == o.Z;
        public override bool Equals(object o) => o is Point3d p && Equals(p);
        public override int GetHashCode() => X.GetHashCode() ^ Y.GetHashCode() * 7 ^ Z.GetHashCode() * 13;
        public static bool operator ==(Point3d a, Point3d b) => a.Equals(b);
        public static bool operator !=(Point3d a, Point3d b) => !a.Equals(b);
        public override string ToString() => "(" + X + "," + Y + "," + Z + ")";
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public struct Extents3d
    {
        public Geometry.Point3d MinPoint { get; }
        public Geometry.Point3d MaxPoint { get; }
        public Extents3d(Geometry.Point3d min, Geometry.Point3d max) { MinPoint = min; MaxPoint = max; }
    }
}

namespace Autodesk.AutoCAD.Colors
{
    /// <summary>An ACI colour number (the namespace is imported by 005).</summary>
    public sealed class Color
    {
        public short ColorIndex { get; set; }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>A document's window.</summary>
    public class Window
    {
        public bool Focused { get; private set; }
        /// <summary>
        /// Only sets the flag; no window receives the input focus.
        /// </summary>
        public void Focus() { Focused = true; }
    }
}

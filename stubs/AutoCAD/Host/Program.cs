// Stand-in for the AutoCAD program (acad.exe / accoreconsole.exe): acad [drawing] [/i drawing] [/s script].
namespace AcadStandIn
{
    public static class Program
    {
        [System.STAThread]
        public static int Main(string[] args) => Host.Run(args);
    }
}

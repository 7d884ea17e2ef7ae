namespace EvraTra.My
{
    /// <summary>
    /// The start that the VB My application gave the program: visual styles on, Form1 as main form.
    /// </summary>
    internal static class MyApplication
    {
        [global::System.STAThread]
        internal static void Main()
        {
            global::System.Windows.Forms.Application.EnableVisualStyles();
            global::System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);
            global::System.Windows.Forms.Application.Run(new Form1());
        }
    }
}

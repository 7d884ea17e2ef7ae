namespace EvraTra.My.Resources
{
    /// <summary>
    /// The program's pictures (blank placeholders), from My\Resources.resx.
    /// </summary>
    internal static class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager =>
            resourceMan ?? (resourceMan = new global::System.Resources.ResourceManager("EvraTra.My.Resources.Resources", typeof(Resources).Assembly));

        private static global::System.Drawing.Bitmap Get(string name) => (global::System.Drawing.Bitmap)ResourceManager.GetObject(name);

        internal static global::System.Drawing.Bitmap stages_1 => Get("stages_1");
        internal static global::System.Drawing.Bitmap stages_2 => Get("stages_2");
        internal static global::System.Drawing.Bitmap stages_3 => Get("stages_3");
        internal static global::System.Drawing.Bitmap stages_4 => Get("stages_4");
        internal static global::System.Drawing.Bitmap Next_transparent_32x32 => Get("Next_transparent_32x32");
        internal static global::System.Drawing.Bitmap Back_transparent_32x32 => Get("Back_transparent_32x32");
        internal static global::System.Drawing.Bitmap Ok_transparent_32x32 => Get("Ok_transparent_32x32");
        internal static global::System.Drawing.Bitmap logo => Get("logo");
    }
}

// Stand-in, for Mono only (which has no WPF), for the WPF image types of PresentationCore that the
// AutoCAD ribbon stand-in and 005 use: an image source and BitmapFrame.Create(uri), which reads the file.
using System;
using System.IO;

[assembly: System.Reflection.AssemblyVersion("4.0.0.0")]

namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}

namespace System.Windows.Media.Imaging
{
    public abstract class BitmapSource : ImageSource
    {
    }

    public class BitmapFrame : BitmapSource
    {
        /// <summary>The image file read.</summary>
        public Uri BaseUri { get; private set; }
        public byte[] Data { get; private set; }

        public static BitmapFrame Create(Uri bitmapUri)
        {
            string path = bitmapUri.IsAbsoluteUri ? bitmapUri.LocalPath : bitmapUri.OriginalString;
            return new BitmapFrame { BaseUri = bitmapUri, Data = File.ReadAllBytes(path) };
        }
    }
}

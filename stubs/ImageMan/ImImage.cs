// Stand-in for DTI.ImageMan's ImImage and TifEncoder: one page held as a System.Drawing bitmap.
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace DTI.ImageMan
{
    public class ImImage
    {
        internal readonly Bitmap Bitmap;

        internal ImImage(Image img) { Bitmap = new Bitmap(img); }

        /// <summary>Reads every page of the image in the stream (a TIFF may hold several).</summary>
        internal static ImImage[] LoadAll(Stream s)
        {
            s.Position = 0;
            using (var img = Image.FromStream(s))
            {
                int n = img.GetFrameCount(FrameDimension.Page);
                var pages = new ImImage[n];
                for (int i = 0; i < n; i++)
                {
                    img.SelectActiveFrame(FrameDimension.Page, i);
                    pages[i] = new ImImage(img);
                }
                return pages;
            }
        }

        public static ImImage Load(Stream s) { return LoadAll(s)[0]; }

        public byte[] ToByteArray(Codecs.ImageEncoder enc)
        {
            using (var ms = new MemoryStream())
            {
                Bitmap.Save(ms, enc.Format);
                return ms.ToArray();
            }
        }

        public Bitmap GetBitmapImage() { return new Bitmap(Bitmap); }
    }
}

namespace DTI.ImageMan.Codecs
{
    public abstract class ImageEncoder { internal abstract ImageFormat Format { get; } }

    public class TifEncoder : ImageEncoder { internal override ImageFormat Format { get { return ImageFormat.Tiff; } } }
}

// Stand-in for Winnovative.WnvHtmlConvert.PdfConverter (an HTML renderer): renders no HTML, but writes a PDF
// with one page per <img> of the HTML file, the image filling the page (JPEG embedded with DCTDecode).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace Winnovative.WnvHtmlConvert
{
    public class PdfConverter
    {
        /// <summary>
        /// The key is stored but never read, so output is the same with or without it, unlike
        /// Winnovative's converter, which uses LicenseKey to unlock the library.
        /// </summary>
        public string LicenseKey { get; set; }

        public void SavePdfFromHtmlFileToFile(string htmlFile, string pdfFile)
        {
            var imgs = Regex.Matches(File.ReadAllText(htmlFile), @"<img\b[^>]*>", RegexOptions.IgnoreCase);
            var objs = new List<byte[]>();
            var kids = new StringBuilder();
            foreach (Match m in imgs)
            {
                byte[] jpg = ReadJpeg(Attr(m.Value, "src"));
                int w, h, comps;
                JpegSize(jpg, out w, out h, out comps);
                // The page takes the size the HTML gives the image (CSS px = 0.75 pt), else the image's own.
                double pw = Px(Attr(m.Value, "width"), w) * 0.75, ph = Px(Attr(m.Value, "height"), h) * 0.75;
                int n = 3 + objs.Count;
                kids.Append(n).Append(" 0 R ");
                objs.Add(Ascii(string.Format(CultureInfo.InvariantCulture,
                    "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /XObject << /Im0 {2} 0 R >> >> /Contents {3} 0 R >>",
                    pw, ph, n + 1, n + 2)));
                objs.Add(Stream(string.Format("<< /Type /XObject /Subtype /Image /Width {0} /Height {1} /ColorSpace /{2} /BitsPerComponent 8 /Filter /DCTDecode",
                    w, h, comps == 1 ? "DeviceGray" : comps == 4 ? "DeviceCMYK" : "DeviceRGB"), jpg));
                objs.Add(Stream("<<", Ascii(string.Format(CultureInfo.InvariantCulture, "q {0:0.##} 0 0 {1:0.##} 0 0 cm /Im0 Do Q", pw, ph))));
            }
            objs.Insert(0, Ascii("<< /Type /Catalog /Pages 2 0 R >>"));
            objs.Insert(1, Ascii("<< /Type /Pages /Kids [" + kids + "] /Count " + imgs.Count + " >>"));

            using (var fs = File.Create(pdfFile))
            {
                var offsets = new List<long>();
                Write(fs, "%PDF-1.4\n");
                for (int i = 0; i < objs.Count; i++)
                {
                    offsets.Add(fs.Position);
                    Write(fs, (i + 1) + " 0 obj\n");
                    fs.Write(objs[i], 0, objs[i].Length);
                    Write(fs, "\nendobj\n");
                }
                long xref = fs.Position;
                Write(fs, "xref\n0 " + (objs.Count + 1) + "\n0000000000 65535 f \n");
                foreach (long o in offsets) Write(fs, o.ToString("D10") + " 00000 n \n");
                Write(fs, "trailer\n<< /Size " + (objs.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            }
        }

        private static string Attr(string tag, string name)
        {
            var m = Regex.Match(tag, @"\b" + name + @"\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value + m.Groups[2].Value + m.Groups[3].Value : null;
        }

        private static double Px(string value, int fallback)
        {
            double d;
            return value != null && double.TryParse(value.Replace("px", ""), NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : fallback;
        }

        // A JPEG file as it is; any other image is encoded to JPEG first.
        private static byte[] ReadJpeg(string src)
        {
            // src is taken only as a local path or a file: URI, and a relative path resolves
            // against the process's current directory. A browser-style renderer such as
            // Winnovative resolves it against the HTML file's own location and can also fetch http
            // images.
            string path = src.StartsWith("file:", StringComparison.OrdinalIgnoreCase) ? new Uri(src).LocalPath : src;
            byte[] data = File.ReadAllBytes(path);
            if (data.Length > 2 && data[0] == 0xFF && data[1] == 0xD8) return data;
            using (var img = Image.FromFile(path))
            using (var ms = new MemoryStream())
            {
                img.Save(ms, ImageFormat.Jpeg);
                return ms.ToArray();
            }
        }

        // Width, height and colour components from the JPEG's start-of-frame segment.
        private static void JpegSize(byte[] j, out int w, out int h, out int comps)
        {
            for (int p = 2; p + 9 < j.Length; p += 2 + (j[p + 2] << 8 | j[p + 3]))
            {
                byte marker = j[p + 1];
                if (marker >= 0xC0 && marker <= 0xCF && marker != 0xC4 && marker != 0xC8 && marker != 0xCC)
                {
                    h = j[p + 5] << 8 | j[p + 6];
                    w = j[p + 7] << 8 | j[p + 8];
                    comps = j[p + 9];
                    return;
                }
            }
            throw new InvalidDataException("JPEG without a frame header.");
        }

        private static byte[] Stream(string dict, byte[] data)
        {
            var ms = new MemoryStream();
            Write(ms, dict + " /Length " + data.Length + " >>\nstream\n");
            ms.Write(data, 0, data.Length);
            Write(ms, "\nendstream");
            return ms.ToArray();
        }

        private static byte[] Ascii(string s) { return Encoding.ASCII.GetBytes(s); }
        private static void Write(Stream s, string text) { var b = Ascii(text); s.Write(b, 0, b.Length); }
    }
}

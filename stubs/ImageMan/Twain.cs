// Stand-in for DTI.ImageMan.Twain (a TWAIN scanner, a device): each subfolder of the folder named by the
// environment variable QSDIGITALIZA_SCANNER is one scanner, and its image files, in name order, are the pages it feeds.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;

namespace DTI.ImageMan.Twain
{
    public enum PixelTypes { BW, Gray, RGB }
    public enum UserInterfaces { NoUI, ShowUI }

    public class Identity
    {
        internal readonly string Folder;
        internal int NextPage;
        internal Identity(string folder) { Folder = folder; }
        public string ProductName { get { return Path.GetFileName(Folder); } }
    }

    public class TwainControl : Component
    {
        private static readonly string[] Extensions = { ".bmp", ".gif", ".jpg", ".jpeg", ".png", ".tif", ".tiff" };
        private List<Identity> sources;

        /// <summary>The scanners, read once from the folder the environment variable names (none when it is unset).</summary>
        public List<Identity> Sources
        {
            get
            {
                if (sources == null)
                {
                    string root = Environment.GetEnvironmentVariable("QSDIGITALIZA_SCANNER");
                    sources = string.IsNullOrEmpty(root) || !Directory.Exists(root) ? new List<Identity>()
                        : Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).Select(d => new Identity(d)).ToList();
                }
                return sources;
            }
        }

        public Identity CurrentSource { get; set; }
        public int Resolution { get; set; }
        public int Brightness { get; set; }
        public PixelTypes PixelType { get; set; }
        public int MaxPages { get; set; }
        public bool ShowIndicators { get; set; }
        public UserInterfaces UserInterface { get; set; }
        public bool UseADF { get; set; }
        public bool UseDuplex { get; set; }

        /// <summary>The current source's next page, or null when its feeder is empty.</summary>
        public Image ScanPage()
        {
            if (CurrentSource == null) throw new InvalidOperationException("No source selected.");
            var pages = Directory.GetFiles(CurrentSource.Folder)
                .Where(f => Extensions.Contains(Path.GetExtension(f).ToLowerInvariant()))
                .OrderBy(f => f, StringComparer.Ordinal).ToArray();
            if (CurrentSource.NextPage >= pages.Length) return null;
            using (var img = Image.FromFile(pages[CurrentSource.NextPage++])) return new Bitmap(img);
        }

        public void CloseSource() { }
    }
}

// Stand-in for DTI.ImageMan.Winforms: the Viewer control (shows the current page of its image list) and its enums.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using BitMiracle.LibTiff.Classic;
using System.Windows.Forms;

namespace DTI.ImageMan.Winforms
{
    public enum ScaleMode { None, DisplayOnly }
    public enum MouseFunctions { None }
    public enum MouseWheelBehaviors { None, ScrollVertical }
    public delegate bool ProcessCallback(int percent);

    public class Viewer : Control
    {
        public Viewer()
        {
            Images = new ImageCollection(this);
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
        }

        public ImageCollection Images { get; private set; }

        // Set by the designer; the display always fits the page to the control.
        public bool AdjustVerticalResolution { get; set; }
        public bool AntialiasDisplay { get; set; }
        public bool AsyncLoad { get; set; }
        public bool AutoCenter { get; set; }
        public bool AutoRefresh { get; set; }
        public ScaleMode AutoScaleMode { get; set; }
        public MouseFunctions LeftButtonBehavior { get; set; }
        public MouseFunctions RightButtonBehavior { get; set; }
        public MouseWheelBehaviors MouseWheelBehavior { get; set; }
        public int MouseZoomPercentage { get; set; }
        public ProcessCallback ProcessCallback { get; set; }
        public bool ScaleMouseEventCoordinates { get; set; }
        public Point ScrollableOrigin { get; set; }
        public Size ScrollableRegion { get; set; }
        public bool ScrollOnMouseWheel { get; set; }
        public float ZoomLevel { get; set; }

        /// <summary>Appends every page of the image in the stream and shows the first of them.</summary>
        public void Load(Stream s) { Images.AddShown(ImImage.LoadAll(s)); }

        public void Load(string path)
        {
            using (var fs = File.OpenRead(path)) Load(fs);
        }

        /// <summary>Saves all pages to one multi-page TIFF file (RGB, LZW), written by LibTiff.Net since libgdiplus cannot add pages.</summary>
        public void Save(string path)
        {
            if (Images.Count == 0) throw new InvalidOperationException("No image to save.");
            using (var tif = Tiff.Open(path, "w"))
            {
                for (int i = 0; i < Images.Count; i++)
                    using (var page = new Bitmap(Images[i].Bitmap.Width, Images[i].Bitmap.Height, PixelFormat.Format24bppRgb))
                    {
                        using (var g = Graphics.FromImage(page)) g.DrawImage(Images[i].Bitmap, 0, 0, page.Width, page.Height);
                        tif.SetField(TiffTag.IMAGEWIDTH, page.Width);
                        tif.SetField(TiffTag.IMAGELENGTH, page.Height);
                        tif.SetField(TiffTag.SAMPLESPERPIXEL, 3);
                        tif.SetField(TiffTag.BITSPERSAMPLE, 8);
                        tif.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB);
                        tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
                        tif.SetField(TiffTag.COMPRESSION, Compression.LZW);
                        tif.SetField(TiffTag.ROWSPERSTRIP, page.Height);
                        tif.SetField(TiffTag.SUBFILETYPE, FileType.PAGE);
                        tif.SetField(TiffTag.PAGENUMBER, i, Images.Count);
                        var data = page.LockBits(new Rectangle(0, 0, page.Width, page.Height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
                        var row = new byte[page.Width * 3];
                        for (int y = 0; y < page.Height; y++)
                        {
                            Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length);
                            for (int x = 0; x < row.Length; x += 3) { byte b = row[x]; row[x] = row[x + 2]; row[x + 2] = b; }
                            tif.WriteScanline(row, y);
                        }
                        page.UnlockBits(data);
                        tif.WriteDirectory();
                    }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(BackColor);
            if (Images.CurrentImageIndex < 0) return;
            var b = Images[Images.CurrentImageIndex].Bitmap;
            float z = Math.Min((float)Width / b.Width, (float)Height / b.Height);
            float w = b.Width * z, h = b.Height * z;
            e.Graphics.DrawImage(b, (Width - w) / 2, (Height - h) / 2, w, h);
        }
    }

    /// <summary>The viewer's pages and which of them is shown.</summary>
    public class ImageCollection
    {
        private readonly List<ImImage> list = new List<ImImage>();
        private readonly Viewer owner;
        private int current = -1;

        internal ImageCollection(Viewer owner) { this.owner = owner; }

        public int Count { get { return list.Count; } }
        public ImImage this[int index] { get { return list[index]; } }

        public int CurrentImageIndex
        {
            get { return current; }
            set { current = list.Count == 0 ? -1 : Math.Max(0, Math.Min(value, list.Count - 1)); owner.Invalidate(); }
        }

        public void Add(ImImage img) { list.Add(img); if (current < 0) CurrentImageIndex = 0; }

        internal void AddShown(ImImage[] pages) { list.AddRange(pages); CurrentImageIndex = list.Count - pages.Length; }

        public void Clear() { list.Clear(); CurrentImageIndex = -1; }
        public void RemoveAt(int index) { list.RemoveAt(index); CurrentImageIndex = current; }
        public void MoveFirst() { CurrentImageIndex = 0; }
        public void MovePrevious() { CurrentImageIndex = current - 1; }
        public void MoveNext() { CurrentImageIndex = current + 1; }
        public void MoveLast() { CurrentImageIndex = list.Count - 1; }
    }
}

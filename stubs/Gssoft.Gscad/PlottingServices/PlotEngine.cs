// Stand-in of the GstarCAD API (Gssoft.Gscad.PlottingServices), written for this project: plotting a layout to a
// file as a plug-in does it (PlotInfo with override PlotSettings, PlotInfoValidator, the publish engine's
// BeginPlot/BeginDocument/BeginPage/BeginGenerateGraphics/.../EndPlot). The area (window or extents) is fitted into
// the media, centred when asked (else at the lower left), and drawn by PlotRenderer; EndDocument writes the file the
// device makes: PNG or JPEG of the media's pixel size, or a one-page PDF of the media's size holding the drawing as
// an image (150 dpi). Plotting runs in the foreground (BACKGROUNDPLOT is not consulted).
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Text;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.PlottingServices
{
    public enum ProcessPlotState
    {
        NotPlotting = 0,
        ForegroundPlotting = 1,
    }

    public enum MatchingPolicy
    {
        MatchDisabled = 1,
        MatchEnabled = 2,
    }

    public class PlotInfo : RXObject
    {
        public ObjectId Layout { get; set; }
        public PlotSettings OverrideSettings { get; set; }
        public bool IsValidated { get; internal set; }
    }

    public class PlotPageInfo : RXObject
    {
    }

    public class PlotInfoValidator : RXObject
    {
        /// <summary>
        /// Stored but never read in this stub; the CAD's validator uses this policy to match the
        /// requested media to one the device offers.
        /// </summary>
        public MatchingPolicy MediaMatchingPolicy { get; set; } = MatchingPolicy.MatchDisabled;

        /// <summary>A plot needs a layout and settings naming a device and a media of it (eInvalidPlotInfo otherwise).</summary>
        public void Validate(PlotInfo info)
        {
            Layout layout = info.Layout.Target as Layout;
            PlotSettings settings = info.OverrideSettings ?? layout;
            // This stub checks only for a layout, settings, a device format and a known media
            // size, whereas the CAD's validator checks the plot configuration more fully.
            if (layout == null || settings == null || settings.DeviceFormat == null || !settings.TryGetMediaSize(out _, out _))
            {
                throw new InvalidOperationException("eInvalidPlotInfo");
            }
            info.IsValidated = true;
        }
    }

    public static class PlotFactory
    {
        internal static PlotEngine mActive;

        public static ProcessPlotState ProcessPlotState
        {
            get { return mActive == null ? ProcessPlotState.NotPlotting : ProcessPlotState.ForegroundPlotting; }
        }

        /// <summary>One engine at a time, as in the CAD (eAlreadyActive while another is not disposed).</summary>
        public static PlotEngine CreatePublishEngine()
        {
            if (mActive != null) throw new InvalidOperationException("eAlreadyActive");
            mActive = new PlotEngine();
            return mActive;
        }
    }

    public class PlotEngine : DisposableWrapper
    {
        private PlotInfo mInfo;
        private string mFileName;
        private Bitmap mSheet;
        private double mMediaWidthMm, mMediaHeightMm;

        internal PlotEngine()
        {
        }

        /// <summary>
        /// Empty in this stub, and its arguments are ignored; the CAD's engine starts the plot job
        /// here and drives the progress dialog.
        /// </summary>
        public void BeginPlot(object plotProgressDialog, object parameters)
        {
        }

        /// <summary>
        /// documentName, parameters and copies are ignored in this stub, which writes a single
        /// file, while the CAD takes copies as the number of copies to plot.
        /// </summary>
        public void BeginDocument(PlotInfo plotInfo, string documentName, object parameters, int copies, bool plotToFile, string fileName)
        {
            if (plotInfo == null || !plotInfo.IsValidated) throw new InvalidOperationException("eInvalidPlotInfo");
            if (!plotToFile || string.IsNullOrEmpty(fileName)) throw new InvalidOperationException("eNoPlotFile: the stand-in plots to files only");
            mInfo = plotInfo;
            mFileName = fileName;
        }

        /// <summary>
        /// Empty in this stub, so pageInfo and lastPage have no effect and the whole area is drawn
        /// as one sheet in BeginGenerateGraphics; in the CAD, BeginPage starts each page.
        /// </summary>
        public void BeginPage(PlotPageInfo pageInfo, PlotInfo plotInfo, bool lastPage, object parameters)
        {
        }

        public void BeginGenerateGraphics(object parameters)
        {
            Layout layout = (Layout)mInfo.Layout.Target;
            PlotSettings ps = mInfo.OverrideSettings ?? layout;
            Database db = layout.Database;
            ps.TryGetMediaSize(out double mediaW, out double mediaH);
            int pixelsX, pixelsY;
            if (ps.DeviceFormat == "pdf")
            {
                mMediaWidthMm = mediaW;
                mMediaHeightMm = mediaH;
                pixelsX = (int)Math.Round(mediaW / 25.4 * 150);
                pixelsY = (int)Math.Round(mediaH / 25.4 * 150);
            }
            else
            {
                pixelsX = (int)Math.Round(mediaW);
                pixelsY = (int)Math.Round(mediaH);
            }

            Point2d min, max;
            if (ps.PlotType == PlotType.Window)
            {
                min = ps.PlotWindowArea.MinPoint;
                max = ps.PlotWindowArea.MaxPoint;
            }
            else
            {
                min = new Point2d(db.Extmin.X, db.Extmin.Y);
                max = new Point2d(db.Extmax.X, db.Extmax.Y);
            }
            double w = Math.Max(max.X - min.X, 1e-9), h = Math.Max(max.Y - min.Y, 1e-9);
            double scale = Math.Min(pixelsX / w, pixelsY / h);
            // The view centre: the area's centre, or (not centred) the point that puts the area's lower left corner at
            // the sheet's lower left corner.
            Point2d center = ps.PlotCentered
                ? new Point2d((min.X + max.X) / 2, (min.Y + max.Y) / 2)
                : new Point2d(min.X + pixelsX / scale / 2, min.Y + pixelsY / scale / 2);

            mSheet = new Bitmap(pixelsX, pixelsY, PixelFormat.Format24bppRgb);
            using (Graphics g = Graphics.FromImage(mSheet))
            {
                g.Clear(Color.White);
                BlockTableRecord btr = (BlockTableRecord)layout.BlockTableRecordId.Target;
                bool monochrome = string.Equals(ps.CurrentStyleSheet, "monochrome.ctb", StringComparison.OrdinalIgnoreCase);
                new PlotRenderer(g, db, center, scale, pixelsX, pixelsY, monochrome).DrawBlock(btr);
            }
        }

        public void EndGenerateGraphics(object parameters)
        {
        }

        public void EndPage(object parameters)
        {
        }

        public void EndDocument(object parameters)
        {
            if (mSheet == null) return;
            PlotSettings ps = mInfo.OverrideSettings ?? (PlotSettings)mInfo.Layout.Target;
            switch (ps.DeviceFormat)
            {
                case "png":
                    mSheet.Save(mFileName, ImageFormat.Png);
                    break;
                case "jpg":
                    mSheet.Save(mFileName, ImageFormat.Jpeg);
                    break;
                default:
                    WritePdf(mFileName, mSheet, mMediaWidthMm / 25.4 * 72, mMediaHeightMm / 25.4 * 72);
                    break;
            }
            mSheet.Dispose();
            mSheet = null;
        }

        public void EndPlot(object parameters)
        {
        }

        protected override void DeleteUnmanagedObject()
        {
            mSheet?.Dispose();
            if (PlotFactory.mActive == this) PlotFactory.mActive = null;
        }

        // A one-page PDF whose page (in points) shows the sheet as a JPEG image (DCTDecode).
        private static void WritePdf(string path, Bitmap sheet, double pageW, double pageH)
        {
            byte[] jpeg;
            using (MemoryStream ms = new MemoryStream())
            {
                sheet.Save(ms, ImageFormat.Jpeg);
                jpeg = ms.ToArray();
            }
            string w = pageW.ToString("0.##", CultureInfo.InvariantCulture), h = pageH.ToString("0.##", CultureInfo.InvariantCulture);
            string content = $"q {w} 0 0 {h} 0 0 cm /Im0 Do Q\n";
            string[] objects =
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                $"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {w} {h}] /Resources << /XObject << /Im0 4 0 R >> >> /Contents 5 0 R >>",
                null,
                $"<< /Length {content.Length} >>\nstream\n{content}endstream",
            };
            Encoding latin = Encoding.GetEncoding("ISO-8859-1");
            using (FileStream fs = new FileStream(path, FileMode.Create, FileAccess.Write))
            {
                long[] offsets = new long[objects.Length];
                Action<string> put = s => { byte[] b = latin.GetBytes(s); fs.Write(b, 0, b.Length); };
                put("%PDF-1.4\n");
                for (int i = 0; i < objects.Length; i++)
                {
                    offsets[i] = fs.Position;
                    if (objects[i] != null)
                    {
                        put($"{i + 1} 0 obj\n{objects[i]}\nendobj\n");
                        continue;
                    }
                    put($"{i + 1} 0 obj\n<< /Type /XObject /Subtype /Image /Width {sheet.Width} /Height {sheet.Height} /ColorSpace /DeviceRGB " +
                        $"/BitsPerComponent 8 /Filter /DCTDecode /Length {jpeg.Length} >>\nstream\n");
                    fs.Write(jpeg, 0, jpeg.Length);
                    put("\nendstream\nendobj\n");
                }
                long xref = fs.Position;
                StringBuilder sb = new StringBuilder($"xref\n0 {objects.Length + 1}\n0000000000 65535 f \n");
                foreach (long o in offsets) sb.Append(o.ToString("D10")).Append(" 00000 n \n");
                sb.Append($"trailer\n<< /Size {objects.Length + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
                put(sb.ToString());
            }
        }
    }
}

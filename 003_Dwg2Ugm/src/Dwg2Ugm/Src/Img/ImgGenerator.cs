/*
 * Sends the model-space layout to the CAD plot engine and writes the result to imgFilePath. The
 * output device comes from the file extension, and the paper or pixel size comes from the first
 * two corners. Settings copied from the layout are overridden with the device, window, centring
 * and style sheet, then validated. One page then goes through the engine's nested Begin/End calls.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using Gssoft.Gscad.ApplicationServices;
using Gssoft.Gscad.DatabaseServices;
using Gssoft.Gscad.Geometry;
using Gssoft.Gscad.PlottingServices;
namespace Dwg2Ugm.Src.Img
{
    /// <summary>
    /// Plots the model space of a drawing, a window of it or its extents, to an image or PDF file through the CAD's
    /// plot engine. The file type follows the extension of imgFilePath (.png, .jpg, .pdf).
    /// </summary>
    public static class ImgGenerator
    {
        /// <summary>
        /// Longest side of a raster image in pixels; the other side follows the window's proportions.
        /// </summary>
        public static int mImgLongSide_Pixel = 2000;
        public static void PlotImg(Document doc, Database db, string imgFilePath, string plotStyle, PlotType plotType, List<Point3d> corners)
        {
            string ext = Path.GetExtension(imgFilePath).ToLowerInvariant();
            // Any extension other than .pdf or .png, including .jpeg or none, goes to the JPG
            // device.
            string device = ext == ".pdf" ? "DWG To PDF.pc3" : ext == ".png" ? "PublishToWeb PNG.pc3" : "PublishToWeb JPG.pc3";
            // "multiColor" keeps the drawing's colours, anything else plots black.
            string styleSheet = plotStyle == "multiColor" ? "acad.ctb" : "monochrome.ctb";
            // Only corners[0] and corners[1] are read, and at least two must be given. The sizes
            // are absolute, so the order of the two corners does not matter.
            double width = Math.Abs(corners[1].X - corners[0].X);
            double height = Math.Abs(corners[1].Y - corners[0].Y);
            string media;
            if (ext == ".pdf")
            {
                // A square or wider window gets landscape A3; a taller one gets portrait.
                media = width >= height ? "ISO_full_bleed_A3_(420.00_x_297.00_MM)" : "ISO_full_bleed_A3_(297.00_x_420.00_MM)";
            }
            else
            {
                double longSide = Math.Max(width, height);
                // For a 300 by 150 window, longSide is 300, so the media is 2000 x 1000 pixels. A
                // zero-size window gets 2000 x 2000. The Max with 1 keeps a very thin window at
                // one pixel or more.
                int pixelsX = longSide > 0 ? Math.Max(1, (int)Math.Round(mImgLongSide_Pixel * width / longSide)) : mImgLongSide_Pixel;
                int pixelsY = longSide > 0 ? Math.Max(1, (int)Math.Round(mImgLongSide_Pixel * height / longSide)) : mImgLongSide_Pixel;
                media = $"UserDefinedRaster ({pixelsX}.00 x {pixelsY}.00Pixels)";
            }
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTable bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                BlockTableRecord ms = tr.GetObject(bt[BlockTableRecord.ModelSpace], OpenMode.ForRead) as BlockTableRecord;
                Layout layout = tr.GetObject(ms.LayoutId, OpenMode.ForRead) as Layout;
                using (PlotSettings ps = new PlotSettings(layout.ModelType))
                {
                    ps.CopyFrom(layout);
                    PlotSettingsValidator psv = PlotSettingsValidator.Current;
                    psv.SetPlotConfigurationName(ps, device, media);
                    if (plotType == PlotType.Window)
                    {
                        // Extents2d takes the lower-left then the upper-right point, so the
                        // coordinates are sorted. For other plot types, the corners only set the
                        // media size.
                        psv.SetPlotWindowArea(ps, new Extents2d(Math.Min(corners[0].X, corners[1].X), Math.Min(corners[0].Y, corners[1].Y), Math.Max(corners[0].X, corners[1].X), Math.Max(corners[0].Y, corners[1].Y)));
                    }
                    psv.SetPlotType(ps, plotType);
                    psv.SetPlotCentered(ps, true);
                    psv.SetCurrentStyleSheet(ps, styleSheet);
                    PlotInfo plotInfo = new PlotInfo();
                    plotInfo.Layout = ms.LayoutId;
                    plotInfo.OverrideSettings = ps;
                    PlotInfoValidator piv = new PlotInfoValidator();
                    piv.MediaMatchingPolicy = MatchingPolicy.MatchEnabled;
                    piv.Validate(plotInfo);
                    // Polls every 50 ms, with no time limit, until no plot is in progress before
                    // starting this one.
                    while (PlotFactory.ProcessPlotState != ProcessPlotState.NotPlotting)
                    {
                        Thread.Sleep(50);
                    }
                    using (PlotEngine pe = PlotFactory.CreatePublishEngine())
                    {
                        pe.BeginPlot(null, null);
                        // One copy, with plotting to file on, written to imgFilePath.
                        pe.BeginDocument(plotInfo, doc.Name, null, 1, true, imgFilePath);
                        pe.BeginPage(new PlotPageInfo(), plotInfo, true, null);
                        pe.BeginGenerateGraphics(null);
                        pe.EndGenerateGraphics(null);
                        pe.EndPage(null);
                        pe.EndDocument(null);
                        pe.EndPlot(null);
                    }
                }
                tr.Commit();
            }
        }
    }
}

// Stand-in of the GstarCAD API (Gssoft.Gscad), written for this project: the plot settings a plug-in fills in before
// it plots (device, media, what area, centring, plot style table) and the validator that sets them, as the CAD checks
// them. Devices the stand-in knows: "PublishToWeb PNG.pc3", "PublishToWeb JPG.pc3" (raster; media
// "UserDefinedRaster (<w> x <h>Pixels)") and "DWG To PDF.pc3" (media "..._(<w>_x_<h>_MM)", e.g.
// "ISO_full_bleed_A3_(420.00_x_297.00_MM)"). The plotting itself: PlottingServices/PlotEngine.cs.
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using Gssoft.Gscad.Runtime;

namespace Gssoft.Gscad.DatabaseServices
{
    public partial class PlotSettings
    {
        public PlotSettings()
        {
        }

        public PlotSettings(bool modelType)
        {
            ModelType = modelType;
        }

        public string PlotConfigurationName { get; internal set; } = "None";
        public string CanonicalMediaName { get; internal set; } = "";
        public PlotType PlotType { get; internal set; } = PlotType.Extents;
        public Extents2d PlotWindowArea { get; internal set; }
        public bool PlotCentered { get; internal set; }
        public string CurrentStyleSheet { get; internal set; } = "";

        /// <summary>Copies the plot settings (and the model/paper kind) of another plot settings object or layout.</summary>
        public void CopyFrom(RXObject other)
        {
            PlotSettings from = other as PlotSettings;
            if (from == null) throw new ArgumentException("eWrongObjectType");
            ModelType = from.ModelType;
            PlotSettingsName = from.PlotSettingsName;
            PlotConfigurationName = from.PlotConfigurationName;
            CanonicalMediaName = from.CanonicalMediaName;
            PlotType = from.PlotType;
            PlotWindowArea = from.PlotWindowArea;
            PlotCentered = from.PlotCentered;
            CurrentStyleSheet = from.CurrentStyleSheet;
        }

        // Output kind of the device: "png", "jpg" or "pdf" (null when there is no device).
        internal string DeviceFormat
        {
            get { return PlotSettingsValidator.FormatOf(PlotConfigurationName); }
        }

        // Media size: pixels for raster devices, millimetres for PDF.
        internal bool TryGetMediaSize(out double width, out double height)
        {
            Match m = Regex.Match(CanonicalMediaName, @"\(\s*([0-9.]+)\s*_?x_?\s*([0-9.]+)\s*_?(Pixels|MM|Inches)\s*\)", RegexOptions.IgnoreCase);
            width = height = 0;
            if (!m.Success) return false;
            width = double.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture);
            height = double.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture);
            if (m.Groups[3].Value.Equals("Inches", StringComparison.OrdinalIgnoreCase))
            {
                width *= 25.4;
                height *= 25.4;
            }
            return width > 0 && height > 0;
        }
    }

    public sealed class PlotSettingsValidator
    {
        private static readonly PlotSettingsValidator mCurrent = new PlotSettingsValidator();

        private PlotSettingsValidator()
        {
        }

        public static PlotSettingsValidator Current { get { return mCurrent; } }

        internal static string FormatOf(string device)
        {
            switch ((device ?? "").ToLowerInvariant())
            {
                case "publishtoweb png.pc3": return "png";
                case "publishtoweb jpg.pc3": return "jpg";
                case "dwg to pdf.pc3": return "pdf";
                default: return null;
            }
        }

        /// <summary>Sets the device and its media; an unknown device or a media of the wrong kind is refused (eInvalidInput).</summary>
        public void SetPlotConfigurationName(PlotSettings plotSettings, string plotDeviceName, string mediaName)
        {
            string format = FormatOf(plotDeviceName);
            if (format == null) throw new ArgumentException("eInvalidInput: no plot device " + plotDeviceName);
            string before = plotSettings.CanonicalMediaName;
            plotSettings.CanonicalMediaName = mediaName ?? "";
            bool pixels = (mediaName ?? "").IndexOf("Pixels", StringComparison.OrdinalIgnoreCase) >= 0;
            if (mediaName != null && (!plotSettings.TryGetMediaSize(out _, out _) || pixels != (format != "pdf")))
            {
                plotSettings.CanonicalMediaName = before;
                throw new ArgumentException("eInvalidInput: media " + mediaName + " not on " + plotDeviceName);
            }
            plotSettings.PlotConfigurationName = plotDeviceName;
        }

        public void SetPlotWindowArea(PlotSettings plotSettings, Extents2d window)
        {
            if (window.MaxPoint.X - window.MinPoint.X <= 0 || window.MaxPoint.Y - window.MinPoint.Y <= 0)
            {
                throw new ArgumentException("eInvalidInput: empty plot window");
            }
            plotSettings.PlotWindowArea = window;
        }

        /// <summary>Window needs a window area set before; Extents plots the drawing's extents.</summary>
        public void SetPlotType(PlotSettings plotSettings, PlotType plotType)
        {
            if (plotType == PlotType.Window && plotSettings.PlotWindowArea.MaxPoint.X <= plotSettings.PlotWindowArea.MinPoint.X)
            {
                throw new ArgumentException("eInvalidInput: no plot window");
            }
            plotSettings.PlotType = plotType;
        }

        public void SetPlotCentered(PlotSettings plotSettings, bool isCentered)
        {
            plotSettings.PlotCentered = isCentered;
        }

        /// <summary>The stand-in knows acad.ctb (colours as drawn) and monochrome.ctb (all black).</summary>
        public void SetCurrentStyleSheet(PlotSettings plotSettings, string styleSheetName)
        {
            if (!string.Equals(styleSheetName, "acad.ctb", StringComparison.OrdinalIgnoreCase)
                && !string.Equals(styleSheetName, "monochrome.ctb", StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("eInvalidInput: no plot style table " + styleSheetName);
            }
            plotSettings.CurrentStyleSheet = styleSheetName;
        }
    }
}

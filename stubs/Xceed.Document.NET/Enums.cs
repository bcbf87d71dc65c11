// Stands in for Xceed DocX (Xceed.Document.NET): the enumerations and small value classes 005_EvveTix uses.
using System.Drawing;
using System.Text.RegularExpressions;

namespace Xceed.Document.NET
{
    public enum TableDesign { None, TableGrid, DarkListAccent4 }
    public enum AutoFit { Contents, Window, ColumnWidth, Fixed }
    public enum TableBorderType { Top, Bottom, Left, Right, InsideH, InsideV }
    // Border widths in eighths of a point: one = 2 (1/4 pt) ... nine = 48 (6 pt).
    public enum BorderSize { one = 2, two = 4, three = 6, four = 8, five = 12, eight = 36, nine = 48 }
    public enum VerticalAlignment { Top, Center, Bottom }
    public enum Alignment { left, center, right, both }

    public class Border
    {
        public BorderSize Size { get; set; } = BorderSize.one;
        public Color Color { get; set; } = Color.Black;
    }

    /// <summary>Run formatting given to replaced text; unset members leave the run as it was.</summary>
    public class Formatting
    {
        public bool? Bold { get; set; }
        public Color? FontColor { get; set; }
    }

    public abstract class ReplaceTextOptionsBase
    {
        public RegexOptions RegExOptions { get; set; }
        public Formatting NewFormatting { get; set; }
    }

    /// <summary>Replaces every occurrence of SearchValue by NewValue.</summary>
    public class StringReplaceTextOptions : ReplaceTextOptionsBase
    {
        public string SearchValue { get; set; }
        public string NewValue { get; set; }
    }

    /// <summary>Replaces every match of FindPattern by what RegexMatchHandler returns for the match's first group.</summary>
    public class FunctionReplaceTextOptions : ReplaceTextOptionsBase
    {
        public string FindPattern { get; set; }
        public System.Func<string, string> RegexMatchHandler { get; set; }
    }

    /// <summary>Puts NewObject (picture, hyperlink or table) where SearchValue stands.</summary>
    public class ObjectReplaceTextOptions
    {
        public string SearchValue { get; set; }
        public DocumentElement NewObject { get; set; }
        public RegexOptions RegExOptions { get; set; }
    }

    /// <summary>Something that can be put into the document in place of a text.</summary>
    public abstract class DocumentElement
    {
    }
}

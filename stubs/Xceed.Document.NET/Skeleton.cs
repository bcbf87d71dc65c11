// Stands in for Xceed DocX: the types and members 005_EvveTix calls (first skeleton).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Text.RegularExpressions;

namespace Xceed.Document.NET
{
    public enum TableDesign { None, TableGrid, DarkListAccent4 }
    public enum AutoFit { Contents, Window, ColumnWidth, Fixed }
    public enum TableBorderType { Top, Bottom, Left, Right, InsideH, InsideV }
    public enum BorderSize { one, two, three, four, five, six, seven, eight, nine }
    public enum VerticalAlignment { Top, Center, Bottom }
    public enum Alignment { left, center, right, both }

    public class Border { public BorderSize Size { get; set; } public Color Color { get; set; } }
    public class Formatting { public bool? Bold { get; set; } public Color? FontColor { get; set; } }

    public abstract class ReplaceTextOptionsBase { public RegexOptions RegExOptions { get; set; } public Formatting NewFormatting { get; set; } }
    public class StringReplaceTextOptions : ReplaceTextOptionsBase { public string SearchValue { get; set; } public string NewValue { get; set; } }
    public class FunctionReplaceTextOptions : ReplaceTextOptionsBase { public string FindPattern { get; set; } public Func<string, string> RegexMatchHandler { get; set; } }
    public class ObjectReplaceTextOptions { public string SearchValue { get; set; } public DocumentElement NewObject { get; set; } public RegexOptions RegExOptions { get; set; } }

    public abstract class DocumentElement { }
    public class Image { public Picture CreatePicture(float height, float width) { throw new NotImplementedException(); } }
    public class Picture : DocumentElement { }
    public class Hyperlink : DocumentElement { }
    public class Table : DocumentElement
    {
        public TableDesign Design { get; set; }
        public AutoFit AutoFit { get; set; }
        public List<Row> Rows { get { throw new NotImplementedException(); } }
        public void SetBorder(TableBorderType borderType, Border border) { throw new NotImplementedException(); }
    }
    public class Row { public List<Cell> Cells { get { throw new NotImplementedException(); } } }
    public class Cell
    {
        public List<Paragraph> Paragraphs { get { throw new NotImplementedException(); } }
        public VerticalAlignment VerticalAlignment { get; set; }
        public Color FillColor { get; set; }
    }
    public class Paragraph : DocumentElement
    {
        public Alignment Alignment { get; set; }
        public Paragraph Append(string text) { throw new NotImplementedException(); }
        public Paragraph AppendPicture(Picture picture) { throw new NotImplementedException(); }
        public Paragraph FontSize(double fontSize) { throw new NotImplementedException(); }
        public Paragraph Bold(bool isBold = true) { throw new NotImplementedException(); }
        public void InsertPageBreakAfterSelf() { throw new NotImplementedException(); }
    }

    public abstract class Document : IDisposable
    {
        public bool ReplaceText(ReplaceTextOptionsBase options) { throw new NotImplementedException(); }
        public List<string> FindUniqueByPattern(string pattern, RegexOptions options) { throw new NotImplementedException(); }
        public Image AddImage(string filename) { throw new NotImplementedException(); }
        public bool ReplaceTextWithObject(ObjectReplaceTextOptions options) { throw new NotImplementedException(); }
        public Hyperlink AddHyperlink(string text, Uri uri) { throw new NotImplementedException(); }
        public Table AddTable(int rowCount, int columnCount) { throw new NotImplementedException(); }
        public void SaveAs(string filename) { throw new NotImplementedException(); }
        public void Dispose() { }
    }
}

namespace Xceed.Words.NET
{
    public class DocX : Xceed.Document.NET.Document
    {
        public static DocX Load(string filename) { throw new NotImplementedException(); }
    }
}

// Stands in for Xceed DocX (Xceed.Document.NET): images, pictures, hyperlinks and tables with their
// rows, cells and paragraphs, each written as the matching DocumentFormat.OpenXml elements.
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;

namespace Xceed.Document.NET
{
    /// <summary>A picture file added to the document; CreatePicture gives it a size.</summary>
    public class Image
    {
        private readonly Document _doc;
        private readonly byte[] _bytes;
        private readonly string _contentType;
        private readonly Dictionary<OpenXmlPart, string> _relIds = new Dictionary<OpenXmlPart, string>();

        internal Image(Document doc, byte[] bytes, string extension)
        {
            _doc = doc;
            _bytes = bytes;
            switch ((extension ?? "").ToLowerInvariant())
            {
                case ".png": _contentType = "image/png"; break;
                case ".gif": _contentType = "image/gif"; break;
                case ".bmp": _contentType = "image/bmp"; break;
                case ".tif": case ".tiff": _contentType = "image/tiff"; break;
                default: _contentType = "image/jpeg"; break;
            }
            RelId(doc.MainPart);
        }

        // The picture's relation in the part (body, header or footer) that shows it.
        internal string RelId(OpenXmlPart part)
        {
            if (!_relIds.TryGetValue(part, out var id))
            {
                ImagePart imagePart;
                if (part is MainDocumentPart main) imagePart = main.AddImagePart(_contentType);
                else if (part is HeaderPart header) imagePart = header.AddImagePart(_contentType);
                else imagePart = ((FooterPart)part).AddImagePart(_contentType);
                using (var s = new System.IO.MemoryStream(_bytes)) imagePart.FeedData(s);
                id = part.GetIdOfPart(imagePart);
                _relIds[part] = id;
            }
            return id;
        }

        /// <summary>A picture of this image, height and width in points.</summary>
        public Picture CreatePicture(float height, float width) => new Picture(_doc, this, height, width);
    }

    /// <summary>An inline picture of a given size (points).</summary>
    public class Picture : DocumentElement
    {
        private readonly Document _doc;
        private readonly Image _image;
        internal readonly float Height, Width;

        internal Picture(Document doc, Image image, float height, float width)
        {
            _doc = doc;
            _image = image;
            Height = height;
            Width = width;
        }

        internal W.Drawing CreateDrawing(OpenXmlPart part)
        {
            long cx = (long)(Width * 12700), cy = (long)(Height * 12700);
            uint id = _doc.NextDrawingId();
            string name = "Picture " + id;
            return new W.Drawing(
                new DW.Inline(
                    new DW.Extent { Cx = cx, Cy = cy },
                    new DW.EffectExtent { LeftEdge = 0, TopEdge = 0, RightEdge = 0, BottomEdge = 0 },
                    new DW.DocProperties { Id = id, Name = name },
                    new DW.NonVisualGraphicFrameDrawingProperties(new A.GraphicFrameLocks { NoChangeAspect = true }),
                    new A.Graphic(new A.GraphicData(
                        new PIC.Picture(
                            new PIC.NonVisualPictureProperties(
                                new PIC.NonVisualDrawingProperties { Id = 0U, Name = name },
                                new PIC.NonVisualPictureDrawingProperties()),
                            new PIC.BlipFill(new A.Blip { Embed = _image.RelId(part) }, new A.Stretch(new A.FillRectangle())),
                            new PIC.ShapeProperties(
                                new A.Transform2D(new A.Offset { X = 0, Y = 0 }, new A.Extents { Cx = cx, Cy = cy }),
                                new A.PresetGeometry(new A.AdjustValueList()) { Preset = A.ShapeTypeValues.Rectangle })))
                    { Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture" }))
                { DistanceFromTop = 0U, DistanceFromBottom = 0U, DistanceFromLeft = 0U, DistanceFromRight = 0U });
        }
    }

    /// <summary>A text linking to an address.</summary>
    public class Hyperlink : DocumentElement
    {
        private readonly string _text;
        private readonly Uri _uri;

        internal Hyperlink(Document doc, string text, Uri uri)
        {
            _text = text;
            _uri = uri;
        }

        internal W.Hyperlink CreateElement(OpenXmlPart part)
        {
            var rel = part.AddHyperlinkRelationship(_uri, true);
            var rPr = new W.RunProperties { Color = new W.Color { Val = "0563C1" }, Underline = new W.Underline { Val = W.UnderlineValues.Single } };
            return new W.Hyperlink(new W.Run(rPr, new W.Text(_text) { Space = SpaceProcessingModeValues.Preserve })) { Id = rel.Id, History = true };
        }
    }

    /// <summary>A table made by AddTable, placed with ReplaceTextWithObject.</summary>
    public class Table : DocumentElement
    {
        internal readonly W.Table Element;
        private readonly List<Row> _rows;
        private TableDesign _design = TableDesign.TableGrid;
        private AutoFit _autoFit = AutoFit.ColumnWidth;

        internal Table(Document doc, int rowCount, int columnCount)
        {
            var tblPr = new W.TableProperties(new W.TableWidth { Width = "0", Type = W.TableWidthUnitValues.Auto });
            var grid = new W.TableGrid();
            int colWidth = 9000 / Math.Max(1, columnCount);
            for (int c = 0; c < columnCount; c++) grid.Append(new W.GridColumn { Width = colWidth.ToString() });
            Element = new W.Table(tblPr, grid);
            _rows = new List<Row>();
            for (int r = 0; r < rowCount; r++)
            {
                var tr = new W.TableRow();
                for (int c = 0; c < columnCount; c++)
                    tr.Append(new W.TableCell(
                        new W.TableCellProperties(new W.TableCellWidth { Width = colWidth.ToString(), Type = W.TableWidthUnitValues.Dxa }),
                        new W.Paragraph()));
                Element.Append(tr);
                _rows.Add(new Row(doc, tr));
            }
        }

        public List<Row> Rows => _rows;

        public TableDesign Design
        {
            get => _design;
            set
            {
                _design = value;
                Element.GetFirstChild<W.TableProperties>().TableStyle = value == TableDesign.None ? null : new W.TableStyle { Val = value.ToString() };
            }
        }

        /// <summary>Window spreads the table over the page width; Contents sizes it to its texts.</summary>
        public AutoFit AutoFit
        {
            get => _autoFit;
            set
            {
                _autoFit = value;
                var tblPr = Element.GetFirstChild<W.TableProperties>();
                tblPr.TableWidth = value == AutoFit.Window
                    ? new W.TableWidth { Width = "5000", Type = W.TableWidthUnitValues.Pct }
                    : new W.TableWidth { Width = "0", Type = W.TableWidthUnitValues.Auto };
                tblPr.TableLayout = new W.TableLayout { Type = value == AutoFit.Fixed || value == AutoFit.ColumnWidth ? W.TableLayoutValues.Fixed : W.TableLayoutValues.Autofit };
            }
        }

        public void SetBorder(TableBorderType borderType, Border border)
        {
            var tblPr = Element.GetFirstChild<W.TableProperties>();
            var borders = tblPr.TableBorders ?? (tblPr.TableBorders = new W.TableBorders());
            var size = (uint)border.Size;
            var color = Document.Hex(border.Color);
            switch (borderType)
            {
                case TableBorderType.Top: borders.TopBorder = new W.TopBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
                case TableBorderType.Bottom: borders.BottomBorder = new W.BottomBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
                case TableBorderType.Left: borders.LeftBorder = new W.LeftBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
                case TableBorderType.Right: borders.RightBorder = new W.RightBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
                case TableBorderType.InsideH: borders.InsideHorizontalBorder = new W.InsideHorizontalBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
                case TableBorderType.InsideV: borders.InsideVerticalBorder = new W.InsideVerticalBorder { Val = W.BorderValues.Single, Size = size, Color = color }; break;
            }
        }
    }

    public class Row
    {
        public List<Cell> Cells { get; }

        internal Row(Document doc, W.TableRow tr)
        {
            Cells = tr.Elements<W.TableCell>().Select(tc => new Cell(doc, tc)).ToList();
        }
    }

    public class Cell
    {
        private readonly W.TableCell _tc;
        private VerticalAlignment _verticalAlignment;
        private System.Drawing.Color _fillColor = System.Drawing.Color.White;

        internal Cell(Document doc, W.TableCell tc)
        {
            _tc = tc;
            Paragraphs = tc.Elements<W.Paragraph>().Select(p => new Paragraph(doc, p)).ToList();
        }

        public List<Paragraph> Paragraphs { get; }

        public VerticalAlignment VerticalAlignment
        {
            get => _verticalAlignment;
            set
            {
                _verticalAlignment = value;
                _tc.TableCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment
                {
                    Val = value == VerticalAlignment.Top ? W.TableVerticalAlignmentValues.Top
                        : value == VerticalAlignment.Center ? W.TableVerticalAlignmentValues.Center : W.TableVerticalAlignmentValues.Bottom
                };
            }
        }

        public System.Drawing.Color FillColor
        {
            get => _fillColor;
            set
            {
                _fillColor = value;
                _tc.TableCellProperties.Shading = new W.Shading { Val = W.ShadingPatternValues.Clear, Color = "auto", Fill = Document.Hex(value) };
            }
        }
    }

    /// <summary>A paragraph of the body or of a table cell.</summary>
    public class Paragraph : DocumentElement
    {
        private readonly Document _doc;
        internal readonly W.Paragraph Element;
        private Alignment _alignment;

        internal Paragraph(Document doc, W.Paragraph p)
        {
            _doc = doc;
            Element = p;
        }

        public Alignment Alignment
        {
            get => _alignment;
            set
            {
                _alignment = value;
                var pPr = Element.ParagraphProperties ?? Element.PrependChild(new W.ParagraphProperties());
                pPr.Justification = new W.Justification
                {
                    Val = value == Alignment.left ? W.JustificationValues.Left : value == Alignment.center ? W.JustificationValues.Center
                        : value == Alignment.right ? W.JustificationValues.Right : W.JustificationValues.Both
                };
            }
        }

        /// <summary>The paragraph's text.</summary>
        public string Text => Document.TextOf(Element);

        /// <summary>A new paragraph holding text, right after this one.</summary>
        public Paragraph InsertParagraphAfterSelf(string text)
        {
            var p = new W.Paragraph();
            Element.InsertAfterSelf(p);
            return new Paragraph(_doc, p).Append(text);
        }

        public Paragraph Append(string text)
        {
            var r = new W.Run();
            Document.SetText(r, text, null);
            Element.Append(r);
            return this;
        }

        public Paragraph AppendPicture(Picture picture)
        {
            Element.Append(new W.Run(picture.CreateDrawing(_doc.MainPart)));
            return this;
        }

        private IEnumerable<W.RunProperties> RunProperties() =>
            Element.Elements<W.Run>().Select(r => r.RunProperties ?? r.PrependChild(new W.RunProperties()));

        /// <summary>Font size in points for the paragraph's texts.</summary>
        public Paragraph FontSize(double fontSize)
        {
            var halfPoints = ((int)Math.Round(fontSize * 2)).ToString();
            // Every run already in the paragraph gets this size in this stub, unlike DocX, where
            // FontSize formats only the text added by the latest Append.
            foreach (var rPr in RunProperties().ToList())
            {
                rPr.FontSize = new W.FontSize { Val = halfPoints };
                rPr.FontSizeComplexScript = new W.FontSizeComplexScript { Val = halfPoints };
            }
            return this;
        }

        public Paragraph Bold(bool isBold = true)
        {
            // Bold is set or cleared on every run of the paragraph in this stub, whereas DocX
            // applies it only to the text of the latest Append.
            foreach (var rPr in RunProperties().ToList()) rPr.Bold = isBold ? new W.Bold() : null;
            return this;
        }

        public void InsertPageBreakAfterSelf()
        {
            Element.InsertAfterSelf(new W.Paragraph(new W.Run(new W.Break { Type = W.BreakValues.Page })));
        }
    }
}

// Stands in for Xceed DocX (Xceed.Document.NET.Document): loads, edits and saves a .docx through
// DocumentFormat.OpenXml. Only the members 005_EvveTix calls: text, pattern, picture, hyperlink and
// table replacements in the body, headers and footers, and the pieces to build tables.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Xceed.Document.NET
{
    public abstract class Document : IDisposable
    {
        private MemoryStream _stream;
        internal WordprocessingDocument Word;
        private uint _nextDrawingId = 1000;

        internal MainDocumentPart MainPart => Word.MainDocumentPart;

        protected void Open(string filename)
        {
            var bytes = File.ReadAllBytes(filename);
            _stream = new MemoryStream();
            _stream.Write(bytes, 0, bytes.Length);
            _stream.Position = 0;
            Word = WordprocessingDocument.Open(_stream, true);
        }

        internal uint NextDrawingId() => _nextDrawingId++;

        public void SaveAs(string filename)
        {
            MainPart.Document.Save();
            foreach (var h in MainPart.HeaderParts) h.Header.Save();
            foreach (var f in MainPart.FooterParts) f.Footer.Save();
            using (Word.Clone(filename)) { }
        }

        public void Dispose()
        {
            Word?.Dispose();
            _stream?.Dispose();
            Word = null;
        }

        // Body, headers and footers with the part each belongs to (pictures and links need the part's relations).
        private IEnumerable<KeyValuePair<OpenXmlPart, OpenXmlElement>> Roots()
        {
            yield return new KeyValuePair<OpenXmlPart, OpenXmlElement>(MainPart, MainPart.Document.Body);
            foreach (var h in MainPart.HeaderParts) yield return new KeyValuePair<OpenXmlPart, OpenXmlElement>(h, h.Header);
            foreach (var f in MainPart.FooterParts) yield return new KeyValuePair<OpenXmlPart, OpenXmlElement>(f, f.Footer);
        }

        // The texts of a paragraph's own runs (not those of nested text boxes), in order.
        private static List<W.Text> Texts(W.Paragraph p) =>
            p.Descendants<W.Text>().Where(t => t.Parent is W.Run && t.Ancestors<W.Paragraph>().First() == p).ToList();

        internal static string TextOf(W.Paragraph p) => string.Concat(Texts(p).Select(t => t.Text));

        /// <summary>Calls action for each match of re in every paragraph, last match first, with the one run that now holds the match.</summary>
        private bool ForEachMatch(Regex re, Action<OpenXmlPart, W.Paragraph, W.Run, Match> action)
        {
            bool found = false;
            foreach (var root in Roots().ToList())
            {
                foreach (var p in root.Value.Descendants<W.Paragraph>().ToList())
                {
                    var matches = re.Matches(TextOf(p)).Cast<Match>().Where(m => m.Length > 0).ToList();
                    for (int i = matches.Count - 1; i >= 0; i--)
                    {
                        action(root.Key, p, Isolate(p, matches[i].Index, matches[i].Length), matches[i]);
                        found = true;
                    }
                }
            }
            return found;
        }

        // Splits runs so that [start, start+length) of the paragraph's text is one run, emptied of its content.
        private static W.Run Isolate(W.Paragraph p, int start, int length)
        {
            SplitAt(p, start, true);
            SplitAt(p, start + length, false);
            var runs = new List<W.Run>();
            int pos = 0;
            foreach (var t in Texts(p))
            {
                int len = t.Text.Length;
                if (len > 0 && pos >= start && pos + len <= start + length && !runs.Contains((W.Run)t.Parent))
                    runs.Add((W.Run)t.Parent);
                pos += len;
            }
            foreach (var r in runs.Skip(1)) r.Remove();
            var first = runs[0];
            foreach (var c in first.ChildElements.Where(c => !(c is W.RunProperties)).ToList()) c.Remove();
            return first;
        }

        private static void SplitAt(W.Paragraph p, int pos, bool atStart)
        {
            int s = 0;
            foreach (var t in Texts(p))
            {
                int len = t.Text.Length;
                if (atStart ? (pos >= s && pos < s + len) : (pos > s && pos <= s + len))
                {
                    SplitRun(t, pos - s);
                    return;
                }
                s += len;
            }
        }

        // Moves the text from position k of t, and all that follows t in its run, into a new run after it.
        private static void SplitRun(W.Text t, int k)
        {
            var r = (W.Run)t.Parent;
            bool before = k > 0 || t.ElementsBefore().Any(e => !(e is W.RunProperties));
            bool after = k < t.Text.Length || t.ElementsAfter().Any();
            if (!before || !after) return;
            var r2 = new W.Run();
            if (r.RunProperties != null) r2.Append(r.RunProperties.CloneNode(true));
            var moved = t.ElementsAfter().ToList();
            if (k == 0) moved.Insert(0, t);
            else if (k < t.Text.Length)
            {
                r2.Append(new W.Text(t.Text.Substring(k)) { Space = SpaceProcessingModeValues.Preserve });
                t.Text = t.Text.Substring(0, k);
                t.Space = SpaceProcessingModeValues.Preserve;
            }
            foreach (var e in moved)
            {
                e.Remove();
                r2.Append(e);
            }
            r.InsertAfterSelf(r2);
        }

        // Writes text into a run; a line feed becomes a line break.
        internal static void SetText(W.Run r, string text, Formatting formatting)
        {
            var lines = (text ?? "").Replace("\r\n", "\n").Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0) r.Append(new W.Break());
                r.Append(new W.Text(lines[i]) { Space = SpaceProcessingModeValues.Preserve });
            }
            if (formatting == null) return;
            var rPr = r.RunProperties ?? r.PrependChild(new W.RunProperties());
            if (formatting.Bold.HasValue) rPr.Bold = formatting.Bold.Value ? new W.Bold() : new W.Bold { Val = false };
            if (formatting.FontColor.HasValue) rPr.Color = new W.Color { Val = Hex(formatting.FontColor.Value) };
        }

        internal static string Hex(System.Drawing.Color c) => $"{c.R:X2}{c.G:X2}{c.B:X2}";

        public bool ReplaceText(ReplaceTextOptionsBase options)
        {
            if (options is StringReplaceTextOptions s)
            {
                if (string.IsNullOrEmpty(s.SearchValue)) return false;
                return ForEachMatch(new Regex(Regex.Escape(s.SearchValue), s.RegExOptions),
                    (part, p, r, m) => SetText(r, s.NewValue, s.NewFormatting));
            }
            var f = (FunctionReplaceTextOptions)options;
            // The handler gets the pattern's first group (the whole match when there is none); its result replaces the whole match.
            return ForEachMatch(new Regex(f.FindPattern, f.RegExOptions),
                (part, p, r, m) => SetText(r, f.RegexMatchHandler(m.Groups.Count > 1 ? m.Groups[1].Value : m.Value), f.NewFormatting));
        }

        /// <summary>The distinct texts matching pattern in the body, headers and footers.</summary>
        public List<string> FindUniqueByPattern(string pattern, RegexOptions options)
        {
            var re = new Regex(pattern, options);
            return Roots().SelectMany(root => root.Value.Descendants<W.Paragraph>())
                .SelectMany(p => re.Matches(TextOf(p)).Cast<Match>().Select(m => m.Value))
                .Distinct().ToList();
        }

        /// <summary>Adds the picture file to the document (throws when it can't be read).</summary>
        public Image AddImage(string filename)
        {
            var bytes = File.ReadAllBytes(filename);
            return new Image(this, bytes, Path.GetExtension(filename));
        }

        public Hyperlink AddHyperlink(string text, Uri uri) => new Hyperlink(this, text, uri);

        public Table AddTable(int rowCount, int columnCount) => new Table(this, rowCount, columnCount);

        /// <summary>The paragraphs of the body, those in tables too, in document order.</summary>
        public List<Paragraph> Paragraphs => MainPart.Document.Body.Descendants<W.Paragraph>().Select(p => new Paragraph(this, p)).ToList();

        /// <summary>Puts the picture, hyperlink or table where SearchValue stands; a table takes the place of the text's paragraph.</summary>
        public bool ReplaceTextWithObject(ObjectReplaceTextOptions options)
        {
            if (string.IsNullOrEmpty(options.SearchValue) || options.NewObject == null) return false;
            bool used = false;
            return ForEachMatch(new Regex(Regex.Escape(options.SearchValue), options.RegExOptions), (part, p, r, m) =>
            {
                switch (options.NewObject)
                {
                    case Picture pic:
                        r.Append(pic.CreateDrawing(part));
                        break;
                    case Hyperlink link:
                        r.InsertBeforeSelf(link.CreateElement(part));
                        r.Remove();
                        break;
                    case Table table:
                        var element = used ? (W.Table)table.Element.CloneNode(true) : table.Element;
                        used = true;
                        InsertTable(p, r, element);
                        break;
                }
            });
        }

        // The text after the placeholder moves to a new paragraph after the table; an emptied paragraph gives its place to the table.
        private static void InsertTable(W.Paragraph p, W.Run placeholder, W.Table table)
        {
            var rest = new W.Paragraph();
            if (p.ParagraphProperties != null)
            {
                var pPr = (W.ParagraphProperties)p.ParagraphProperties.CloneNode(true);
                pPr.SectionProperties = null;
                rest.Append(pPr);
            }
            if (placeholder.Parent == p)
            {
                foreach (var e in placeholder.ElementsAfter().ToList())
                {
                    e.Remove();
                    rest.Append(e);
                }
            }
            placeholder.Remove();
            bool restHasText = rest.Elements().Any(e => !(e is W.ParagraphProperties));
            bool pEmpty = !p.Elements().Any(e => !(e is W.ParagraphProperties)) && p.ParagraphProperties?.SectionProperties == null;
            if (pEmpty)
            {
                p.InsertBeforeSelf(table);
                p.Remove();
            }
            else
            {
                p.InsertAfterSelf(table);
            }
            // A table cell must end with a paragraph.
            if (restHasText || table.NextSibling() == null)
                table.InsertAfterSelf(rest);
        }
    }
}

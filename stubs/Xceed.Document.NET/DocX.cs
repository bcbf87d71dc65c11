// Stands in for Xceed DocX (Xceed.Words.NET.DocX): a .docx loaded into memory, edited through
// DocumentFormat.OpenXml and written with SaveAs.
namespace Xceed.Words.NET
{
    public class DocX : Xceed.Document.NET.Document
    {
        public static DocX Load(string filename)
        {
            var doc = new DocX();
            doc.Open(filename);
            return doc;
        }
    }
}

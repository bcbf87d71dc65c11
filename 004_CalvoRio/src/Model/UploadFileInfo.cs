/*
 * Holds a file's type and URL as settable string properties.
 */
namespace CalvoRio.Model
{
    public class UploadFileInfo
    {
     
        public string file_type { get; set; }
        public string file_url { get; set; }
    }
}

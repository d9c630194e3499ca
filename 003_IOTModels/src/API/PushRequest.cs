/*
 * Bundles URN, path, content and MIME type strings, each null until set.
 */
namespace IOTModels.API
{
    public class PushRequest
    {
        public string URN { get; set; }
        public string Path { get; set; }
        public string Content { get; set; }
        public string MimeType { get; set; }
    }
}

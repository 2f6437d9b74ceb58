/*
 * Catalog entry: caption, overview and body text, image strings, an active flag and a group id.
 */
using Teltatro.Shared.Dto;

namespace Teltatro.Shared
{
    public class CCatalog
    {
        public int Id { get; set; }
        public int IdGroup { get; set; }
        public string Caption { get; set; }
        public string Overview { get; set; }
        public string Body { get; set; }
        public string CaptionImage { get; set; }
        public string Images { get; set; }
        public bool IsActive { get; set; }
    }
}

/*
 * News item with caption, image, overview and body, an optional publication date, an optional
 * from–to date range and an active flag.
 */
using Teltatro.Shared.Dto;
using System;

namespace Teltatro.Shared
{
    public class CNews
    {
        public int Id { get; set; }
        public string Caption { get; set; }
        public string CaptionImage { get; set; }
        public string Overview { get; set; }
        public string Body { get; set; }
        public DateTime? DatePublic { get; set; }
        public DateTime? DateFrom { get; set; }
        public DateTime? DateTo { get; set; }
        public bool IsActive { get; set; }
    }
}

/*
 * Image record: an id, raw image bytes and a default flag.
 */
namespace Teltatro.Shared.Dto
{
    public class CImage
    {
        public int Id { get; set; }
        public bool IsDefault { get; set; }
        public byte[] Image { get; set; }
    }
}

/*
 * Plain record pairing an id with a text.
 */
namespace Teltatro.Shared.Dto.Lists
{
    public class CState
    {
        public int Id { get; set; }
        public string Text { get; set; }
    }
}

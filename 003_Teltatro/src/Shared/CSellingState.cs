/*
 * Sale state record with an id and two text fields.
 */
namespace Teltatro.Shared
{
    public class CSellingState
    {
        public int Id { get; set; }
        public string Text { get; set; }
        public string Text_Ru { get; set; }
    }
}

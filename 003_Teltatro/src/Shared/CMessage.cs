/*
 * Plain record holding a message text, an id and extra info.
 */
namespace Teltatro.Shared
{
    public class CMessage
    {
        public int Id { get; set; }
        public string Message { get; set; }
        public string Info { get; set; }
    }
}

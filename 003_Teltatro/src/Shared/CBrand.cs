/*
 * Brand record. CPoolBrands.GetItems fills only Id and Name.
 */
namespace Teltatro.Shared
{
    public class CBrand
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Images { get; set; }
    }
}

/*
 * Row shape that CPoolCatalogsGroup.GetItems fills: a group's id, name and sort position.
 */
namespace Teltatro.Pool.Models.Lists
{
    public class CCatalogsGroup
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public int Ordering { get; set; }
    }
}

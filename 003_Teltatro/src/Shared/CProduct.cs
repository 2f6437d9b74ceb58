/*
 * Product record whose constructor creates an empty brand object, so TBL_Brands is set
 * independently of the IdBrand number.
 */
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Shared
{
    public class CProduct
    {
        public CProduct()
        {
            TBL_Brands = new CBrand();
        }

        public int Id { get; set; }
        public CBrand TBL_Brands { get; set; }
        public int IdBrand { get; set; }
        public string Name { get; set; }
        public int IdCatalog { get; set; }
    }
}

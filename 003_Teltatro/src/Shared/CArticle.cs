/*
 * Article record with an ISBN and an optional product id. The constructor fills the brand, product
 * and file links with empty objects, so they are not null on a new instance.
 */
using Teltatro.Shared.Dto;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Shared
{
    public class CArticle
    {
        public CArticle()
        {
            this.TBL_Brand = new CBrand();
            this.TBL_Product = new CProduct();
            this.TBL_File = new CFile();
        }

        public int Id { get; set; }
        public string ISBN { get; set; }
        public int? IdProduct { get; set; }

        public CBrand TBL_Brand;
        public CProduct TBL_Product { get; set; }
        public CFile TBL_File;
    }
}

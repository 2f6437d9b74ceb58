/*
 * Sale record whose constructor creates empty user, article and state objects, so they are not
 * null on a new instance. TBL_SellingState and IdState are separate members that nothing here
 * keeps in step. DateOfSale is kept as a string, and CheckPhoto holds raw bytes.
 */
namespace Teltatro.Shared
{
    public class CSelling
    {
        public CSelling()
        {
            TBL_User = new CUser();
            TBL_Article = new CArticle();
            TBL_SellingState = new CSellingState();
        }

        public int Id { get; set; }
        public CUser TBL_User { get; set; }
        public CArticle TBL_Article { get; set; }
        public CSellingState TBL_SellingState { get; set; }
        public string CustomerName { get; set; }
        public string CustomerPhone { get; set; }
        public string DateOfSale { get; set; }
        public byte[] CheckPhoto { get; set; }
        public int IdState { get; set; }

    }
}

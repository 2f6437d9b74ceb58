/*
 * Holds the string keys that name the brand, product and status lists.
 */
namespace Teltatro.Shared.Dto.Lists
{
    public static class CConsts
    {
        public const string Brands = "brands";
        public const string Products = "products";
        public const string Statuses = "statuses";
    }
}

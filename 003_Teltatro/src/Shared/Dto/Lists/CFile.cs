/*
 * File row as CPoolFiles uses it. Data is filled only by GetItemById, and IsSelected only by the
 * list methods.
 */
namespace Teltatro.Shared.Dto.Lists

{
    public class CFile
    {
        public int Id { get; set; }
        public string Location { get; set; }
        public string Name { get; set; }
        public string Extension { get; set; }
        public byte[] Data { get; set; }
        public bool? IsSelected { get; set; }
    }
}

/*
 * API company record; JSON names must match these property names.
 */
namespace NORLANIA.VELTEFEN.ScaleControl.Models
{
    public class Company
    {
        public Guid oid { get; set; }
        public string? companyName { get; set; }
        public string? code { get; set; }
    }
}

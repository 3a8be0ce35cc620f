// Plain stand-in for the generated client of the vendor's cloud API (Geo), written for this project: the types its
// generated DTOs and callers name, with only the members they use. The vendor's cloud service can't be had here.
namespace AlroRex.Cloud.Api.Geo
{
    public class UserWithAccessPerRegionModel
    {
        public System.Guid RegionId { get; set; }
        public System.Collections.Generic.ICollection<CustomerModel> Customers { get; set; }
    }

    public class CustomerModel
    {
        public System.Guid CustomerId { get; set; }
        public string Name { get; set; }
        public string Country { get; set; }
    }
}

// Stand-in for QuataVik.Cloud.Client.Directories: the product catalogue calls of the vendor's cloud
// client. The cloud cannot be reached from here, so each call fails as an unreachable endpoint does.
using System.Collections.Generic;
using System.ServiceModel;

namespace QuataVik.Cloud.Client.Directories
{
    public enum SphereType
    {
        TPV_Cars,
        TPV_Medicine
    }

    public class UnitedProduct
    {
        public string Barcode { get; set; }
        public string Name { get; set; }
        public string Classifier { get; set; }
        public string Description { get; set; }
        public bool IsQuantitative { get; set; }
        public bool? IsVatTaxable { get; set; }
    }

    public class DirectoriesClient
    {
        private readonly string _baseAddress;

        internal DirectoriesClient(string baseAddress)
        {
            _baseAddress = baseAddress;
        }

        public UnitedProduct GetUnitedProduct(string barcode)
        {
            throw Unreachable();
        }

        public List<UnitedProduct> GetUnitedProducts(string name)
        {
            throw Unreachable();
        }

        public List<UnitedProduct> GetUnitedProducts(string name, SphereType sphere)
        {
            throw Unreachable();
        }

        private EndpointNotFoundException Unreachable()
        {
            return new EndpointNotFoundException("The product catalogue at " + _baseAddress + " cannot be reached.");
        }
    }
}

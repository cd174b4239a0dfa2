/*
 * Loads two product lists into rows: the actor's own B2B products, and a shared directory of
 * united products searched by name within a chosen sphere. The actor's product provider builds
 * each row from the product's first unit and can reload one product by integer id. When
 * ShowDetails is on, it fetches descriptions in a second pass after the rows are filled. The
 * united product provider uses the cloud client and adds a CPA caption from the local cache to
 * each row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using QuataVik.b2b;

namespace QuataVik.Core.b2bClient
{
	public class b2bProductRowBase:IMatchedUpdateKey
	{
		public int Id { get; set; }
		public Guid Guid { get; set; }
		public int ActorId { set; get; }
		public string Code { get; set; }
		public string Name { get; set; }
		public string FullName { get; set; }
		public string FirstUnit { get; set; }
		public string FirstUnitBarCodes { get; set; }
		public bool FirstUnitHasFraction { get; set; }
		public string CPACode { get; set; }
		public string Category { get; set; }
		public bool HasImage { get; set; }
		public bool HasDescription { get; set; }
		public bool HasAttachment { get; set; }
		public string Description { get; set; }
		public bool IsService { get; set; }
		public bool IsWebAccess { get; set; }
		public bool IsClosed { get; set; }

		/// <summary>
		/// The key must be a boxed int; a key boxed as another type, such as long, throws
		/// InvalidCastException.
		/// </summary>
		public bool Matched(object key)
		{
			return (int)key == Id;
		}
	}

    public class b2bUnitedProductRowBase
    {
        public string Barcode { get; set; }
        public string Name { get; set; }
        public string CPACode { get; set; }
        public string CPACaption { get; set; }
        public string Description { get; set; }
        public bool IsWeight { get; set; }
        public bool IsVatTaxable {get; set;}
    }

    public class b2bUnitedProductsDataProviderBase : DataProviderBase<b2bUnitedProductRowBase, BusinessObjectsServerBase>
    {
        public string ProductName { get; set; }
        public string Sphere { get; set; }

        public b2bUnitedProductsDataProviderBase(BusinessObjectsServerBase BOS) : base(BOS)
        {
            ProductName = string.Empty;
            Sphere = string.Empty;
        }

        public override bool IsSSQLBased
        {
            get { return false; }
        }

        /// <summary>
        /// Only Sphere "1" and "2" send a request. Any other value, including the empty string set
        /// by the constructor, yields no rows.
        /// </summary>
        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            List<Cloud.Client.Directories.UnitedProduct> res = null;
            using (Cloud.Client.CloudClient client = BOS.CreateCloudClient())
            {
                switch (Sphere)
                {
                    case "1":
                        res = client.Directories.GetUnitedProducts(ProductName, Cloud.Client.Directories.SphereType.TPV_Cars);
                        break;
                    case "2":
                        res = client.Directories.GetUnitedProducts(ProductName, Cloud.Client.Directories.SphereType.TPV_Medicine);
                        break;
                    default:
                        break;
                }
            }
            if (res != null)
            {
                foreach (var item in res)
                {
                    Rows.Add(CreateRow(item));
                }
            }
        }

        private b2bUnitedProductRowBase CreateRow(Cloud.Client.Directories.UnitedProduct b2bProduct)
        {
            // A product that is not quantitative is marked as weighed. IsVatTaxable must have a
            // value, since reading Value on a null nullable raises InvalidOperationException.
            b2bUnitedProductRowBase res = new b2bUnitedProductRowBase
            {
                Barcode = b2bProduct.Barcode,
                Name = b2bProduct.Name,
                CPACode = b2bProduct.Classifier,
                Description = b2bProduct.Description,
                IsWeight = !b2bProduct.IsQuantitative,
                IsVatTaxable = b2bProduct.IsVatTaxable.Value
            };
            // The caption stays empty when the cache has no entry for the code.
            Directories.CPAClassifierRow cpaRow = BOS.CacheBase().CPACodes.GetCPAByCode(res.CPACode);
            res.CPACaption = cpaRow == null ? string.Empty : cpaRow.Caption;
            return res;
        }
    }


	public class b2bProductsDataProviderBase : UpdatableDataProviderBase<b2bProductRowBase, BusinessObjectsServerBase>
	{
		/// <summary>
		/// When true, AfterFillRows makes one extra request per product that has a description.
		/// </summary>
		public bool ShowDetails { get; set; }
				
		public b2bProductsDataProviderBase(BusinessObjectsServerBase BOS) : base(BOS)
		{
			ShowDetails = false;
		}

		public override bool IsSSQLBased
		{
			get { return false; }
		}

		protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
		{
			Product[] prdcts = null;
			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;
				// Requests all products of the current actor.
				prdcts = client.GetActorProducts(BOS.CoreParams().B2BActorId, "", "", true);
			}

			foreach (var item in prdcts)
			{
				Rows.Add(CreateRow(item));
			}			
		}

		protected override void FillUpdatedRows(object key)
		{
			Product prdct = null;
			using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
			{
				client.AuthenticationProvider = BOS;
				// The key goes through Convert.ToInt32, so any convertible key is accepted. The
				// row is added only if the returned product has that same id.
				prdct = client.GetProduct(Convert.ToInt32(key));
			}

			if ((prdct != null) && (prdct.Id == Convert.ToInt32(key)))
			{
				Rows.Add(CreateRow(prdct));
			}
		}

		private b2bProductRowBase CreateRow(Product b2bProduct)
		{
			b2bProductRowBase res = new b2bProductRowBase()
			{
				Id = b2bProduct.Id,
				Guid = b2bProduct.Guid,
				ActorId = b2bProduct.ActorId,
				Code = b2bProduct.Code,
				Name = b2bProduct.Name,
				FullName = b2bProduct.FullName,
				CPACode = b2bProduct.CPA,
				Category = b2bProduct.Category,
				IsService = b2bProduct.IsService,
				IsWebAccess = b2bProduct.WebAccess,
				IsClosed = (b2bProduct.State == ProductState.Closed),
				HasImage = b2bProduct.HasImage,
				HasDescription = b2bProduct.HasDescription,
				HasAttachment = b2bProduct.HasAttachment,
			};
			// Only the first unit is shown, and a product without units leaves FirstUnit and its
			// barcodes empty.
			if ((b2bProduct.Units != null) && (b2bProduct.Units.Count() != 0))
			{
				var unit = b2bProduct.Units[0];
				res.FirstUnit = unit.Name;
				res.FirstUnitHasFraction = unit.HasFraction;
				if ((unit.BarCodes != null) && (unit.BarCodes.Count() != 0))
				{
					foreach (var item in unit.BarCodes)
					{
						// Each barcode is prefixed with a comma, and the leading comma is cut off
						// afterwards: "111" and "222" give ",111,222" and then "111,222".
						res.FirstUnitBarCodes = res.FirstUnitBarCodes + "," + item;
					}
					res.FirstUnitBarCodes = res.FirstUnitBarCodes.Substring(1);
				}
			}
			return res;
		}

		protected override void AfterFillRows(RowProcessedCallback callback)
		{
			base.AfterFillRows(callback);

			// A description is fetched only for rows flagged HasDescription, and a blank
			// description from the server leaves the row unchanged. Cancelling through the
			// callback stops the pass, so later rows keep no description.
			if ((Rows.Count() > 0) && ShowDetails)
			{
                RowProcessedCallbackArgs e = new RowProcessedCallbackArgs()
                {
                    TotalCount = Rows.Count,
                    Count = 0,
                    Rows = Rows
                };
                ProductAdditionalInfo addInfo = null;
				using (QuataVik.b2b.b2bClient client = BOS.CreateB2BClient())
				{
					client.AuthenticationProvider = BOS;
					foreach (var item in Rows)
					{
						if (item.HasDescription)
						{
							addInfo = client.GetProductAdditionalInfo(item.ActorId, item.Id);
							if ((addInfo != null) && (!string.IsNullOrWhiteSpace(addInfo.Description)))
							{
								item.Description = addInfo.Description;
							}
						}
                        if (callback != null)
                        {
                            e.Count++;
                            callback(e);
                            if (e.Cancel)
							{
								return;
							}
						}
					}
				}
			}
		}
	}	
}

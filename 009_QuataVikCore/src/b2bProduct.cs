/*
 * Edits a product card that is kept by the b2b service. One constructor builds an empty card, one
 * loads a card by Id and also fetches its description and downloads its image, and one wraps a
 * Product already in hand. Store validates the card, converts it to a Product, creates or updates
 * it, and uploads the description and image only when they differ from the values captured at
 * load. Clone copies the editable fields into a new card that has not been stored.
 */
using QuataVik.b2b;
using System;
using System.Collections.Generic;

namespace QuataVik.Core
{
  public class b2bProduct : PersistableObject
  {
    public int Id { get; set; }
    public Guid Guid { get; set; }
    public String Code { get; set; }
    public String Name { get; set; }
    public String FullName { get; set; }
    public String CPACode { get; set; }
    public String Category { get; set; }
    public Boolean IsService { get; set; }
    public Boolean IsWebAccess { get; set; }
    public Boolean IsClosed { get; set; }
    public QuataVik.b2b.ProductState State { get; set; }
    public Byte[] Image { get; set; }
    /// <summary>
    /// Baseline captured at load. Store compares it with Image by reference, so assigning a
    /// different array with equal bytes still counts as a change.
    /// </summary>
    private Byte[] OldImage { get; set; }

    [SuppressIllegalCharsRemovalExceptNewLine]
    public String Description { get; set; }
    [SuppressIllegalCharsRemovalExceptNewLine]
    private String OldDescription { get; set; }
    public List<b2bUnitRow> ProductUnits { get; set; }

    public b2bProduct(BusinessObjectsServerBase BOS):
      base(BOS)
    {
      Id = 0;
      Guid = Guid.Empty;
      IsService = false;
      // New cards start with web access on, which makes Store demand a Category and an Image.
      IsWebAccess = true;
      State = ProductState.Basic;
      CPACode = "";
      Category = "";
      Description = "";
      OldDescription = "";
      ProductUnits = new List<b2bUnitRow>();
    }

    public b2bProduct(BusinessObjectsServerBase BOS, Int32 Id) :
      this(BOS)
    {
      Product product = null;
      using (QuataVik.b2b.b2bClient b2b = BOS.CreateB2BClient())
      {
        b2b.AuthenticationProvider = BOS;
        product = b2b.GetProduct(Id);
        if (product == null)
        {
          throw new ASException(String.Format(Resources.ElemWithISNNotExists, Convert.ToString(Id), Resources.Product));
        }
        // The extra info is requested only when the product flags a description or image, and
        // blank values are skipped so the defaults stay in place.
        if (product.HasDescription || product.HasImage)
        {
          ProductAdditionalInfo info = b2b.GetProductAdditionalInfo(product.ActorId, product.Id);
          if (info != null)
          {
            if (product.HasDescription && !String.IsNullOrWhiteSpace(info.Description))
            {
              Description = info.Description;
              OldDescription = Description;
            }
            if (product.HasImage && !String.IsNullOrWhiteSpace(info.ImageUrl))
            {
              using (System.Net.WebClient wc = new System.Net.WebClient())
              {
                // Downloads synchronously from the returned URL. A failed download propagates out
                // of the constructor.
                Image = wc.DownloadData(info.ImageUrl);
              }
              // Setting the baseline after the download keeps an unedited image from being
              // uploaded again on Store.
              OldImage = Image;
            }
          }
        }
      }
      // Runs after the client is disposed, because InnerLoad only copies fields.
      InnerLoad(product);
      StoredInDb = true;
    }

    public b2bProduct(BusinessObjectsServerBase BOS, Product prd) :
      this(BOS)
    {
      InnerLoad(prd);
      // Id 0 means the service does not know the card yet, so StoredInDb stays false and Store
      // will create it.
      if (prd.Id != 0)
      {
        StoredInDb = true;
      }
    }


    public override bool AllowStoreAsDraft
    {
      get
      {
        return false;
      }
    }
    public override byte DirectoryLogID
    {
      get
      {
        return 0;
      }
    }
    public override bool DocBased
    {
      get
      {
        return false;
      }
    }

    private void InnerLoad(Product prd)
    {
      Id = prd.Id;
      Guid = prd.Guid;
      Code = prd.Code;
      Name = prd.Name;
      FullName = prd.FullName;
      CPACode = prd.CPA;
      Category = prd.Category;
      IsService = prd.IsService;
      IsWebAccess = prd.WebAccess;
      State = prd.State;
      // Only Closed sets IsClosed, and Store maps the card back to Closed or Basic, so any other
      // state is saved as Basic.
      IsClosed = State == ProductState.Closed;

      // Rows are appended to the list that the chained constructor created empty. A null unit
      // array leaves the card with no units.
      if (prd.Units != null)
      {
        b2bUnitRow unitRow = null;
        foreach (ProductUnit unit in prd.Units)
        {
          unitRow = new b2bUnitRow()
          {
            Id = unit.UnitId,
            Name = unit.Name,
            IsDefault = unit.isDefault,
            HasFraction = unit.HasFraction,
          };
          if (unit.BarCodes != null)
          {
            // When the source has no barcodes, the row keeps the default that b2bUnitRow sets.
            unitRow.BarCodes = unit.BarCodes;
          }
          this.ProductUnits.Add(unitRow);
        }
      }
    }

    public override void Store(StoreRequest sr)
    {
      RemoveIllegalChars();

      if (String.IsNullOrWhiteSpace(Code))
      {
        throw new ASException(String.Format(Resources.FieldIsEmpty, Resources.Code), "Code");
      }
      if (String.IsNullOrWhiteSpace(Name))
      {
        throw new ASException(String.Format(Resources.FieldIsEmpty, Resources.Name), "Name");
      }
      if (String.IsNullOrWhiteSpace(FullName))
      {
        throw new ASException(String.Format(Resources.FieldIsEmpty, Resources.FullName), "FullName");
      }
      if (IsWebAccess)
      {
        if (String.IsNullOrWhiteSpace(Category) || Image == null)
        {
          throw new ASException(String.Format(Resources.IsWebAccessCheckedWhenCategoryImageFieldsAreRequired, Code, Resources.IsAvailableOnPatverSite, Resources.Category, Resources.Image), "IsWebAccess");
        }
      }
      if (ProductUnits.Count == 0)
      {
        throw new ASException(String.Format(Resources.NamedListIsEpmty, Resources.MeasureUnits), "Units");
      }

      DocumentGridRow.ValidateList(ProductUnits, "Units");

      String diffBarCode = "";
      foreach (b2bUnitRow unit in ProductUnits)
      {
        List<String> barCodesList = unit.BarCodesList;
        // Compares every pair of barcodes within one unit after trimming, so "123" and " 123 " are
        // duplicates. Lists with 0 or 1 entries skip the loop, and codes are not compared across
        // units.
        for (Int32 i = 0; i < barCodesList.Count - 1; i++)
        {
          diffBarCode = barCodesList[i];
          for (Int32 j = i + 1; j < barCodesList.Count; j++)
          {
            if (diffBarCode.Trim() == barCodesList[j].Trim())
            {
              throw new ASException(String.Format(Resources.BarCodeRepeated, diffBarCode), "Units");
            }
          }
        }
      }

      // The actor id comes from the core parameters, not from the loaded product.
      Product product = new Product()
      {
        ActorId = BOSBase.CoreParams().B2BActorId,
        Id = this.Id,
        Code = Code,
        Name = Name,
        FullName = FullName,
        CPA = CPACode,
        Category = Category,
        IsService = IsService,
        WebAccess = IsWebAccess
      };
      if (IsClosed)
        product.State = ProductState.Closed;
      else
        product.State = ProductState.Basic;

      // Fill Units
      if (ProductUnits.Count > 0)
      {
        // Units keep list order. A unit with no barcodes gets an empty array rather than null.
        product.Units = new ProductUnit[ProductUnits.Count];
        int i = 0;
        foreach (b2bUnitRow unit in ProductUnits)
        {
          ProductUnit createUnit = new ProductUnit();
          product.Units[i] = createUnit;
          createUnit.Name = unit.Name;
          createUnit.HasFraction = unit.HasFraction;
          createUnit.isDefault = unit.IsDefault;
          if (unit.BarCodesList.Count > 0)
          {
            createUnit.BarCodes = new string[unit.BarCodesList.Count];
            int j = 0;
            foreach (String barCode in unit.BarCodesList)
            {
              createUnit.BarCodes[j] = barCode;
              j++;
            }
          }
          else
            createUnit.BarCodes = new string[0];
          i++;
        }
      }
      // The picture limit is checked only when the image changed; 1,000,000 bytes or more is
      // rejected before the card itself is saved.
      if (Image != OldImage && Image != null && Image.Length >= 1000000)
      {
        throw new ASException(String.Format(Resources.PictureSizeExceededMaximumQuota, 1000000));
      }
      // Store
      try
      {
        using (QuataVik.b2b.b2bClient b2b = BOSBase.CreateB2BClient())
        {
          b2b.AuthenticationProvider = BOSBase;
          // For a new card, AddProduct returns the id. Assigning it to Id makes the description
          // and image uploads below target the new card.
          if (product.Id == 0)
          {  // Создание карточки
            Id = b2b.AddProduct(product);
          }
          else
          { // Обновление карточки
            b2b.AddOrEditProduct(product);
          }
          if (Description != OldDescription)
          {
            b2b.UploadProductDescription(product.ActorId, Id, Description);
          }
          if (Image != OldImage)
          {
            if (Image == null)
            {
              // A cleared image is sent as an 8-byte zeroed array instead of null.
              Image = new byte[8];
            }
            b2b.UploadProductImage(product.ActorId, Id, Image);
          }
          // Group edits skip touching the actor's last update date.
          if (!sr.IsGroupEdited)
          {
            b2b.SetActorLastUpdateDate(product.ActorId);
          }
        }
      }
      catch (Exception exc)
      {
        // Any failure becomes an ASException carrying only the message, and StoredInDb is left
        // unchanged. Id may already hold a newly created card's id if a later upload failed.
        throw new ASException(exc.Message);
      }
      StoredInDb = true;
    }

    //B2B
    public b2bProduct Clone()
    {
      // Id, Guid, State and IsClosed are not copied, so the clone has Id 0 and Store will create a
      // new card. Its baselines are empty, so a non-empty description and a non-null image get
      // uploaded. The image array and barcodes are shared by reference.
      b2bProduct result = new b2bProduct(BOSBase)
      {
        Code = this.Code,
        Name = this.Name,
        FullName = this.FullName,
        CPACode = this.CPACode,
        Category = this.Category,
        IsService = this.IsService,
        IsWebAccess = this.IsWebAccess,
        Image = this.Image,
        Description = this.Description,
      };
      foreach (b2bUnitRow unit in this.ProductUnits)
      {
        b2bUnitRow cloneUnit = new b2bUnitRow()
        {
          Id = unit.Id,
          Name = unit.Name,
          IsDefault = unit.IsDefault,
          HasFraction = unit.HasFraction
        };
        if (unit.BarCodes != null)
        {
          cloneUnit.BarCodes = unit.BarCodes;
        }
        result.ProductUnits.Add(cloneUnit);
      }
      return result;
    }

  }

}

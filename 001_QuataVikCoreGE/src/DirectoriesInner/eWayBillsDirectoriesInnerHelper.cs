/*
 * Supplies fixed code-and-caption lists for shipping types, shipping cost payers, transport types
 * and journal import sources. Each list is a CodeCaptionPairsDataProvider subclass. Each
 * provider's FillData builds one CodeCaptionPairsRow per entry and sets Code to the decimal text
 * of a GEConst enum member cast to short. It takes the caption from Resources and hands the row to
 * the inherited AddRow in a fixed order. Constructor flags, kept in fields, decide which optional
 * rows appear and whether captions are read for the ka-GE culture or through the plain resource
 * properties.
 */
using System;
using System.Resources;
using System.Text;
using System.Globalization;
using QuataVik.Core.DirectoriesInner;
using QuataVik.Core.GE.Common;


namespace QuataVik.Core.GE.DirectoriesInner
{
    /// <summary>
    /// Shipping type list. It has two rows by default and six when the extended flag is set.
    /// Example: with IsExtented false, FillData yields SupplyWithShipping then
    /// SupplyWithOutShipping. With it true, the order is InternalShipping, those two, then
    /// Distribution, Reversion and SubWayBill.
    /// </summary>
    public class ShippingTypesDataProvider : CodeCaptionPairsDataProvider
    {
        /// <summary>
        /// Set once by the constructor. When true, FillData adds InternalShipping before the supply
        /// pair and Distribution, Reversion and SubWayBill after it.
        /// </summary>
        bool mIsExtented;
        /// <summary>
        /// When true, every caption is fetched by key from Resources.ResourceManager for the ka-GE
        /// culture rather than read from the matching Resources property.
        /// </summary>
        bool mIsGetLocalizationCulture;
        /// <summary>
        /// Both flags default to false, so a plain call gives the two-row list with captions from
        /// the Resources properties.
        /// </summary>
        public ShippingTypesDataProvider(BusinessObjectsServerBase BOS, bool IsExtented = false, bool IsGetLocalizationCulture = false) : base(BOS)
        {
            mIsExtented = IsExtented;
            mIsGetLocalizationCulture = IsGetLocalizationCulture;
        }

        /// <summary>
        /// Builds the rows in the order they are listed, creating a new row object before each
        /// AddRow.
        /// </summary>
        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            // Created on every call, whether or not the localisation flag needs it.
            // ResourceManager.GetString falls back through parent cultures to the neutral
            // resources and returns null only when the key exists nowhere.
            CultureInfo culture = new CultureInfo("ka-GE");
            CodeCaptionPairsRow row = null;
            // Optional leading row. It is present only for the extended list, so it always takes
            // the first position there.
            if (mIsExtented)
            {
                row = new CodeCaptionPairsRow();
                // Code is the enum's short value as plain decimal text; for example, a member with
                // value 4 gives "4".
                row.Code = Convert.ToString((short)GEConst.ShippingTypes.InternalShipping);
                if (mIsGetLocalizationCulture)
                {
                    row.Caption = Resources.ResourceManager.GetString("InternalShipping", culture);
                }
                else
                {
                    row.Caption = Resources.InternalShipping;
                }
                AddRow(row);
            }
            // The two supply rows are added in every mode.
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ShippingTypes.SupplyWithShipping);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("SupplyWithShipping", culture);
            }
            else
            {
                row.Caption = Resources.SupplyWithShipping;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ShippingTypes.SupplyWithOutShipping);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("SupplyWithOutShipping", culture);
            }
            else
            {
                row.Caption = Resources.SupplyWithOutShipping;
            }
            AddRow(row);
            // The remaining extended rows come after the supply pair, so the base rows keep the
            // same relative order in both modes.
            if (mIsExtented)
            {
                row = new CodeCaptionPairsRow();
                row.Code = Convert.ToString((short)GEConst.ShippingTypes.Distribution);
                if (mIsGetLocalizationCulture)
                {
                    row.Caption = Resources.ResourceManager.GetString("Distribution", culture);
                }
                else
                {
                    row.Caption = Resources.Distribution;
                }
                AddRow(row);
                row = new CodeCaptionPairsRow();
                row.Code = Convert.ToString((short)GEConst.ShippingTypes.Reversion);
                if (mIsGetLocalizationCulture)
                {
                    row.Caption = Resources.ResourceManager.GetString("Reversion", culture);
                }
                else
                {
                    row.Caption = Resources.Reversion;
                }
                AddRow(row);
                row = new CodeCaptionPairsRow();
                row.Code = Convert.ToString((short)GEConst.ShippingTypes.SubWayBill);
                if (mIsGetLocalizationCulture)
                {
                    row.Caption = Resources.ResourceManager.GetString("SubWayBill", culture);
                }
                else
                {
                    row.Caption = Resources.SubWayBill;
                }
                AddRow(row);
            }
        }
    }

    /// <summary>
    /// Who pays shipping costs. The list always has exactly two rows, supplier first and buyer
    /// second, with no optional entries.
    /// </summary>
    public class ShippingCostsTypesDataProvider : CodeCaptionPairsDataProvider
    {
        bool mIsGetLocalizationCulture;
        public ShippingCostsTypesDataProvider(BusinessObjectsServerBase BOS, bool IsGetLocalizationCulture = false) : base(BOS)
        {
            mIsGetLocalizationCulture = IsGetLocalizationCulture;
        }

        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            CultureInfo culture = new CultureInfo("ka-GE");
            CodeCaptionPairsRow row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ShippingCostsTypes.ShippingCostsSuplier);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("ShippingCostsSuplier", culture);
            }
            else
            {
                row.Caption = Resources.ShippingCostsSuplier;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ShippingCostsTypes.ShippingCostsBuyer);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("ShippingCostsBuyer", culture);
            }
            else
            {
                row.Caption = Resources.ShippingCostsBuyer;
            }
            AddRow(row);
        }
    }


    /// <summary>
    /// Transport type list. Cars, Train, Plane, Other and CarsForeign are always added in that
    /// order, followed by CarsCarrier unless it is turned off.
    /// </summary>
    public class TransportTypesDataProvider : CodeCaptionPairsDataProvider
    {
        /// <summary>
        /// Defaults to true in the constructor, so callers must pass false to leave CarsCarrier
        /// out; the other five rows are unaffected.
        /// </summary>
        bool mIncludeCarsCarrier;
        bool mIsGetLocalizationCulture;
        public TransportTypesDataProvider(BusinessObjectsServerBase BOS, bool IncludeCarsCarrier = true, bool IsGetLocalizationCulture = false) : base(BOS)
        {
            mIncludeCarsCarrier = IncludeCarsCarrier;
            mIsGetLocalizationCulture = IsGetLocalizationCulture;
        }

        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            CultureInfo culture = new CultureInfo("ka-GE");
            CodeCaptionPairsRow row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.TransportTypes.Cars);
            if (mIsGetLocalizationCulture)
            {
                // Resource keys here carry a Transport prefix in front of the enum member name.
                row.Caption = Resources.ResourceManager.GetString("TransportCars", culture);
            }
            else
            {
                row.Caption = Resources.TransportCars;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.TransportTypes.Train);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("TransportTrain", culture);
            }
            else
            {
                row.Caption = Resources.TransportTrain;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.TransportTypes.Plane);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("TransportPlane", culture);
            }
            else
            {
                row.Caption = Resources.TransportPlane;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.TransportTypes.Other);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("TransportOther", culture);
            }
            else
            {
                row.Caption = Resources.TransportOther;
            }
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.TransportTypes.CarsForeign);
            if (mIsGetLocalizationCulture)
            {
                row.Caption = Resources.ResourceManager.GetString("TransportCarsForeign", culture);
            }
            else
            {
                row.Caption = Resources.TransportCarsForeign;
            }
            AddRow(row);
            if (mIncludeCarsCarrier)
            {
                row = new CodeCaptionPairsRow();
                row.Code = Convert.ToString((short)GEConst.TransportTypes.CarsCarrier);
                if (mIsGetLocalizationCulture)
                {
                    row.Caption = Resources.ResourceManager.GetString("TransportCarsCarrier", culture);
                }
                else
                {
                    row.Caption = Resources.TransportCarsCarrier;
                }
                AddRow(row);
            }
        }
    }

    /// <summary>
    /// Import source list with two fixed rows, IssuedWayBills then IssuedInvoices. It has no
    /// localisation flag, so captions always come from the Resources properties.
    /// </summary>
    public class ImportFromJournalDataProvider : CodeCaptionPairsDataProvider
    {
        public ImportFromJournalDataProvider(BusinessObjectsServerBase BOS) : base(BOS)
        {
        }

        protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
        {
            CodeCaptionPairsRow row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ImportFromJournalTypes.IssuedWayBills);
            row.Caption = Resources.IssuedWayBills;
            AddRow(row);
            row = new CodeCaptionPairsRow();
            row.Code = Convert.ToString((short)GEConst.ImportFromJournalTypes.IssuedInvoices);
            row.Caption = Resources.IssuedInvoices;
            AddRow(row);
        }
    }
}

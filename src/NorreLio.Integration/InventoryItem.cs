/*
 * Plain data holders for one inventory item and the records hung off it, filled and read by other
 * code. InventoryItem carries the item's scalar fields plus lists of ItemLocation, ItemPricelist,
 * ItemVendor and ItemImage. It also carries a Locations list of InvLoc, and each InvLoc in turn
 * holds a list of InvBin. Every member is a pass-through to a field or an auto-property, with no
 * validation and no required call order. The single derived value is
 * ItemVendor.EstimatedLandedCost. Defaults come only from field initializers, so a fresh instance
 * already carries values such as "EA" units and unit factors of 1.
 */
using System;
using System.Collections.Generic;
using System.Web.Services;
using System.Xml.Serialization;
using NorreLio.Classes;

namespace NorreLio.Integration
{
	/// <summary>
	/// Every property here stores and returns its value as given. Nothing checks ranges, rejects
	/// null or keeps related fields in step, so any rule about valid items has to live in the code
	/// that fills or reads this object.
	/// </summary>
	internal class InventoryItem : Base
	{

        //--------------------- COMMON ------------------------------
		private string number = string.Empty;
		private string description = string.Empty;
		/// <summary>
		/// A new item is an ItemTypes.ITEM unless the caller sets Type.
		/// </summary>
		private ItemTypes type = ItemTypes.ITEM;
		/// <summary>
		/// Unlike the strings, category has no initializer and stays null until set, so readers
		/// must check it before dereferencing.
		/// </summary>
		private Category category;
		private string accountSet = string.Empty;
		/// <summary>
		/// Starts as "", the same value as string.Empty used elsewhere.
		/// </summary>
		private string expAccount = "";
		private decimal costOnPO;
		/// <summary>
		/// Defaults to true, while the neighbouring costOnPO starts at zero.
		/// </summary>
		private bool useLastPPOnPO = true;
		private int reorderQuantity = 0;
		/// <summary>
		/// The buy units both default to "EA" with buyToStock at 1, so an untouched item converts
		/// one to one. The factor is stored as given, and zero or a negative value is not rejected
		/// here.
		/// </summary>
		private string buyUnit = "EA";
		private string buyStockUnit = "EA";
		private decimal buyToStock = 1;
		private bool allowPriceChange = true;
		/// <summary>
		/// Both dates start at Common.DefaultDate rather than the DateTime default. Code testing
		/// whether a date was ever set should compare against Common.DefaultDate.
		/// </summary>
		private DateTime lastSaleDate = Common.DefaultDate;
		private DateTime lastPurchasedDate = Common.DefaultDate;
		private decimal lastPPPerUnit;
		/// <summary>
		/// Evaluated once per instance at construction with local time. It records when the object
		/// was built, and no setter in this class refreshes it when other fields change.
		/// </summary>
		private DateTime updated = DateTime.Now;
		private bool useBOM;
		/// <summary>
		/// BOM quantity is an int starting at 1, while useBOM starts false.
		/// </summary>
		private int bomQuantity = 1;
		private string additionalInfo = string.Empty;
		private bool inActive;
		/// <summary>
		/// These totals are stored values, not sums over itemLocations. Nothing here keeps them
		/// consistent with the per-location figures, so whoever loads one must load or recompute
		/// the other.
		/// </summary>
		private decimal totalAvailableQuantity;
		private decimal totalAllocatedQuantity;
		private decimal totalOnHandQuantity;
		private decimal totalOnHandValue;
		private decimal totalOnPurchaseOrder;
		private decimal totalOpeningQuantity;
		private decimal totalOpeningValue;
		private decimal valueYearStart;
		private decimal quantityYearStart;
		/// <summary>
		/// The sales and cost figures come in pairs with the suffixes YTD and LY. Each is a
		/// separate field with no roll-over logic in this class.
		/// </summary>
		private decimal amountSoldYTD;
		private decimal amountSoldLY;
		private decimal quantitySoldYTD;
		private decimal quantitySoldLY;
		private decimal costOfGoodsYTD;
		private decimal costOfGoodsLY;
		/// <summary>
		/// The transaction counts are Int64, unlike the decimal money and quantity fields beside
		/// them.
		/// </summary>
		private Int64 transactionCountYTD;
		private Int64 transactionCountLY;
		private bool autoBuild;
		private string field01 = string.Empty;
		private string field02 = string.Empty;
		private string field03 = string.Empty;
		private string field04 = string.Empty;
		private string field05 = string.Empty;
		private string field06 = string.Empty;
		private string barCode = string.Empty;
		private decimal standardCost;
		private string binLocation = string.Empty;
		private bool useItemNumberConvention;
		/// <summary>
		/// The sell side mirrors the buy side, with "EA" units and a sellFromStock factor of 1 by
		/// default. It is stored independently of buyToStock.
		/// </summary>
		private string sellUnit = "EA";
		private string sellStockUnit = "EA";
		private decimal sellFromStock = 1;
		/// <summary>
		/// The four segments and itemNumberConvention are plain strings. This class does not
		/// assemble number from them, even when useItemNumberConvention is true.
		/// </summary>
		private string itemSegment1 = string.Empty;
		private string itemSegment2 = string.Empty;
		private string itemSegment3 = string.Empty;
		private string itemSegment4 = string.Empty;
		private string itemNumberConvention = string.Empty;
		private bool isSerialType;
		private string serialType = string.Empty;
		private string itemSerialOrLOTType = string.Empty;
		private decimal repairCharge;
		private string barCode2 = string.Empty;
		private bool voucherCodeEnabled;
		private string voucherCode = string.Empty;
		/// <summary>
		/// Defaults to 1, unlike most decimals here, which start at zero.
		/// </summary>
		private decimal defaultSalesQuantity = 1;
		private string extendedDesc = string.Empty;
		/// <summary>
		/// One flag per document code decides where extendedDesc is used. All of them default to
		/// false and are independent of each other.
		/// </summary>
		private bool extDescOnSI;
		private bool extDescOnSO;
		private bool extDescOnSQ;
		private bool extDescOnSFHQ;
		private bool extDescOnCR;
		private bool extDescOnPI;
		private bool extDescOnPO;
		private bool extDescOnPQ;
		private bool webstoreItem;
		private bool invExtDescOnBRQ;
		private decimal mass;
		private decimal volumetricweight;
		private string unitofmeasure = string.Empty;
		/// <summary>
		/// decW, decH and decD sit behind the properties W, H and D. Cube is not derived from them,
		/// and mass, volumetricweight and factor are likewise separate stored values.
		/// </summary>
		private decimal decW;
		private decimal decH;
		private decimal decD;
		private decimal cube;
		private decimal factor;
		private string dimensionProfileCode = "";
		/// <summary>
		/// Each list is created at construction, so a new item exposes empty, usable collections
		/// rather than null. A setter can still replace one with null.
		/// </summary>
		private List<ItemLocation> itemLocations = new List<ItemLocation>();
		private List<ItemPricelist> itemPricelists = new List<ItemPricelist>();
		private List<ItemVendor> itemVendors = new List<ItemVendor>();
		private List<ItemImage> itemImages = new List<ItemImage>();
		private string bOMNotes = string.Empty;
        //--------------------- COMMON ------------------------------

        public string Number
        {
            get { return number; }
            set { number = value; }
        }

        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        public ItemTypes Type
        {
            get { return type; }
            set { type = value; }
        }

        public Category Category
        {
            get { return category; }
            set { category = value; }
        }

        public string AccountSet
        {
            get { return accountSet; }
            set { accountSet = value; }
        }

        public string ExpAccount
        {
            get { return expAccount; }
            set { expAccount = value; }
        }

        public decimal CostOnPO
        {
            get { return costOnPO; }
            set { costOnPO = value; }
        }

        public bool UseLastPPOnPO
        {
            get { return useLastPPOnPO; }
            set { useLastPPOnPO = value; }
        }

        public int ReorderQuantity
        {
            get { return reorderQuantity; }
            set { reorderQuantity = value; }
        }

        public string BuyUnit
        {
            get { return buyUnit; }
            set { buyUnit = value; }
        }

        public string BuyStockUnit
        {
            get { return buyStockUnit; }
            set { buyStockUnit = value; }
        }

        public decimal BuyToStock
        {
            get { return buyToStock; }
            set { buyToStock = value; }
        }

        public bool AllowPriceChange
        {
            get { return allowPriceChange; }
            set { allowPriceChange = value; }
        }

        public DateTime LastSaleDate
        {
            get { return lastSaleDate; }
            set { lastSaleDate = value; }
        }

        public DateTime LastPurchasedDate
        {
            get { return lastPurchasedDate; }
            set { lastPurchasedDate = value; }
        }

        public decimal LastPPPerUnit
        {
            get { return lastPPPerUnit; }
            set { lastPPPerUnit = value; }
        }

        public DateTime Updated
        {
            get { return updated; }
            set { updated = value; }
        }

        public bool UseBOM
        {
            get { return useBOM; }
            set { useBOM = value; }
        }

        public int BOMQuantity
        {
            get { return bomQuantity; }
            set { bomQuantity = value; }
        }

        public string AdditionalInfo
        {
            get { return additionalInfo; }
            set { additionalInfo = value; }
        }

        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        public decimal TotalAvailableQuantity
        {
            get { return totalAvailableQuantity; }
            set { totalAvailableQuantity = value; }
        }

        public decimal TotalAllocatedQuantity
        {
            get { return totalAllocatedQuantity; }
            set { totalAllocatedQuantity = value; }
        }

        public decimal TotalOnHandQuantity
        {
            get { return totalOnHandQuantity; }
            set { totalOnHandQuantity = value; }
        }

        public decimal TotalOnHandValue
        {
            get { return totalOnHandValue; }
            set { totalOnHandValue = value; }
        }

        public decimal TotalOnPurchaseOrder
        {
            get { return totalOnPurchaseOrder; }
            set { totalOnPurchaseOrder = value; }
        }

        public decimal TotalOpeningQuantity
        {
            get { return totalOpeningQuantity; }
            set { totalOpeningQuantity = value; }
        }

        public decimal TotalOpeningValue
        {
            get { return totalOpeningValue; }
            set { totalOpeningValue = value; }
        }

        public decimal ValueYearStart
        {
            get { return valueYearStart; }
            set { valueYearStart = value; }
        }

        public decimal QuantityYearStart
        {
            get { return quantityYearStart; }
            set { quantityYearStart = value; }
        }

        public decimal AmountSoldYTD
        {
            get { return amountSoldYTD; }
            set { amountSoldYTD = value; }
        }

        public decimal AmountSoldLY
        {
            get { return amountSoldLY; }
            set { amountSoldLY = value; }
        }

        public decimal QuantitySoldYTD
        {
            get { return quantitySoldYTD; }
            set { quantitySoldYTD = value; }
        }

        public decimal QuantitySoldLY
        {
            get { return quantitySoldLY; }
            set { quantitySoldLY = value; }
        }

        public decimal CostOfGoodsYTD
        {
            get { return costOfGoodsYTD; }
            set { costOfGoodsYTD = value; }
        }

        public decimal CostOfGoodsLY
        {
            get { return costOfGoodsLY; }
            set { costOfGoodsLY = value; }
        }

        public Int64 TransactionCountYTD
        {
            get { return transactionCountYTD; }
            set { transactionCountYTD = value; }
        }

        public Int64 TransactionCountLY
        {
            get { return transactionCountLY; }
            set { transactionCountLY = value; }
        }

        public bool AutoBuild
        {
            get { return autoBuild; }
            set { autoBuild = value; }
        }

        public string Field01
        {
            get { return field01; }
            set { field01 = value; }
        }

        public string Field02
        {
            get { return field02; }
            set { field02 = value; }
        }

        public string Field03
        {
            get { return field03; }
            set { field03 = value; }
        }

        public string Field04
        {
            get { return field04; }
            set { field04 = value; }
        }

        public string Field05
        {
            get { return field05; }
            set { field05 = value; }
        }

        public string Field06
        {
            get { return field06; }
            set { field06 = value; }
        }

        public string BarCode
        {
            get { return barCode; }
            set { barCode = value; }
        }

        public decimal StandardCost
        {
            get { return standardCost; }
            set { standardCost = value; }
        }

        public string BinLocation
        {
            get { return binLocation; }
            set { binLocation = value; }
        }

        public bool UseItemNumberConvention
        {
            get { return useItemNumberConvention; }
            set { useItemNumberConvention = value; }
        }

        public string SellUnit
        {
            get { return sellUnit; }
            set { sellUnit = value; }
        }

        public string SellStockUnit
        {
            get { return sellStockUnit; }
            set { sellStockUnit = value; }
        }

        public decimal SellFromStock
        {
            get { return sellFromStock; }
            set { sellFromStock = value; }
        }

        public string ItemSegment1
        {
            get { return itemSegment1; }
            set { itemSegment1 = value; }
        }

        public string ItemSegment2
        {
            get { return itemSegment2; }
            set { itemSegment2 = value; }
        }

        public string ItemSegment3
        {
            get { return itemSegment3; }
            set { itemSegment3 = value; }
        }

        public string ItemSegment4
        {
            get { return itemSegment4; }
            set { itemSegment4 = value; }
        }

        public string ItemNumberConvention
        {
            get { return itemNumberConvention; }
            set { itemNumberConvention = value; }
        }

        public bool IsSerialType
        {
            get { return isSerialType; }
            set { isSerialType = value; }
        }

        public string SerialType
        {
            get { return serialType; }
            set { serialType = value; }
        }

        public string ItemSerialOrLOTType
        {
            get { return itemSerialOrLOTType; }
            set { itemSerialOrLOTType = value; }
        }

        public decimal RepairCharge
        {
            get { return repairCharge; }
            set { repairCharge = value; }
        }

        public string BarCode2
        {
            get { return barCode2; }
            set { barCode2 = value; }
        }

        public bool VoucherCodeEnabled
        {
            get { return voucherCodeEnabled; }
            set { voucherCodeEnabled = value; }
        }

        public string VoucherCode
        {
            get { return voucherCode; }
            set { voucherCode = value; }
        }

        public decimal DefaultSalesQuantity
        {
            get { return defaultSalesQuantity; }
            set { defaultSalesQuantity = value; }
        }

        public string ExtendedDesc
        {
            get { return extendedDesc; }
            set { extendedDesc = value; }
        }

        public bool ExtDescOnSI
        {
            get { return extDescOnSI; }
            set { extDescOnSI = value; }
        }

        public bool ExtDescOnSO
        {
            get { return extDescOnSO; }
            set { extDescOnSO = value; }
        }

        public bool ExtDescOnSQ
        {
            get { return extDescOnSQ; }
            set { extDescOnSQ = value; }
        }

        public bool ExtDescOnSFHQ
        {
            get { return extDescOnSFHQ; }
            set { extDescOnSFHQ = value; }
        }

        public bool ExtDescOnCR
        {
            get { return extDescOnCR; }
            set { extDescOnCR = value; }
        }

        public bool ExtDescOnPI
        {
            get { return extDescOnPI; }
            set { extDescOnPI = value; }
        }

        public bool ExtDescOnPO
        {
            get { return extDescOnPO; }
            set { extDescOnPO = value; }
        }

        public bool ExtDescOnPQ
        {
            get { return extDescOnPQ; }
            set { extDescOnPQ = value; }
        }

        public bool WebstoreItem
        {
            get { return webstoreItem; }
            set { webstoreItem = value; }
        }

        public string DimensionProfileCode
        {
            get { return dimensionProfileCode; }
            set { dimensionProfileCode = value; }
        }

        /// <summary>
        /// Auto-property with no initializer, so it is null on a new item.
        /// </summary>
        public clTaxExemptions TaxExemptions { get; set; }

        /// <summary>
        /// The getter hands out the live list, not a copy. Adding to the returned list changes this
        /// item directly, and the setter keeps the caller's list reference itself.
        /// </summary>
        public List<ItemLocation> ItemLocations
        {
            get { return itemLocations; }
            set { itemLocations = value; }
        }

        public List<ItemPricelist> ItemPricelists
        {
            get { return itemPricelists; }
            set { itemPricelists = value; }
        }

        public List<ItemVendor> ItemVendors
        {
            get { return itemVendors; }
            set { itemVendors = value; }
        }

        public List<ItemImage> ItemImages
        {
            get { return itemImages; }
            set { itemImages = value; }
        }

        public string BOMNotes
        {
            get { return bOMNotes; }
            set { bOMNotes = value; }
        }

        public bool InvExtDescOnBRQ
        {
			get { return invExtDescOnBRQ; }
			set { invExtDescOnBRQ = value; }
		}

        public decimal Mass
        {
			get { return mass; }
			set { mass = value; }
		}

        public decimal VolumetricWeight
        {
			get { return volumetricweight; }
			set { volumetricweight = value; }
		}

        public string UnitOfMeasure
        {
			get { return unitofmeasure; }
			set { unitofmeasure = value; }
		}

        public decimal W
        {
			get { return decW; }
			set { decW = value; }
		}

        public decimal H
        {
			get { return decH; }
			set { decH = value; }
		}

        public decimal D
        {
			get { return decD; }
			set { decD = value; }
		}

        public decimal Cube
        {
			get { return cube; }
			set { cube = value; }
		}

        public decimal Factor
        {
			get { return factor; }
			set { factor = value; }
		}
		/// <summary>
		/// These planning values are auto-properties that start at zero. Each old and current pair,
		/// such as OldMinLevel and MinLevel, is two independent values, and nothing here copies one
		/// into the other.
		/// </summary>
		public decimal OrderLeadTime { get; set; }
		public decimal SafetyFactorPer { get; set; }
		public decimal DaysSalesInStock { get; set; }
		public decimal MinOrderQty { get; set; }
		public decimal NewDailySales { get; set; }
		public decimal OldMinLevel { get; set; }
		public decimal MinLevel { get; set; }
		public decimal OldMaxLevel { get; set; }
		public decimal MaxLevel { get; set; }
		public decimal EconomicOrderQty { get; set; }
		public bool IsPallet { get; set; }
		public bool DimProSales { get; set; }
		public bool DimProPurchases { get; set; }
		/// <summary>
		/// Unlike the field-backed strings, InvWCCode has no initializer and starts as null.
		/// </summary>
		public string InvWCCode { get; set; }

		/// <summary>
		/// Stored on its own. It is not read from itemPricelists.
		/// </summary>
		public decimal Selling { get; set; }

        /// <summary>
        /// The locations named in the request; empty when it names none.
        /// </summary>
        public List<InvLoc> Locations { get; set; } = new List<InvLoc>();

        /// <summary>
        /// Keeps every initializer default, including the empty lists and the construction time in
        /// updated.
        /// </summary>
        public InventoryItem()
        {
        }

        /// <summary>
        /// Only number changes; every other field keeps its initializer default. A null partNumber
        /// is stored as null, replacing the empty-string default.
        /// </summary>
        public InventoryItem(string partNumber)
        {
            number = partNumber;
        }
    }

    /// <summary>
    /// One vendor's terms for an item, held in InventoryItem.ItemVendors. Vendor starts null, and
    /// isPreferred is a per-record flag that nothing here limits to one vendor.
    /// </summary>
    internal class ItemVendor
    {
        private AP.Vendor vendor;
        private string number = string.Empty;
        private string description = string.Empty;
        private int warrantyDays;
        private decimal price;
        private bool isPreferred;
        private decimal discountPercentage;
        private decimal localPrice;
        private decimal landedCostFactor;

        public AP.Vendor Vendor
        {
            get { return vendor; }
            set { vendor = value; }
        }

        public string Number
        {
            get { return number; }
            set { number = value; }
        }

        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        /// <summary>
        /// The public name is spelled WarrentyDays while the field is warrantyDays. Callers bind to
        /// the property spelling, so renaming it changes the name every caller uses.
        /// </summary>
        public int WarrentyDays
        {
            get { return warrantyDays; }
            set { warrantyDays = value; }
        }

        /// <summary>
        /// Price and LocalPrice are separate values. Only localPrice feeds EstimatedLandedCost.
        /// </summary>
        public decimal Price
        {
            get { return price; }
            set { price = value; }
        }

        public bool IsPreferred
        {
            get { return isPreferred; }
            set { isPreferred = value; }
        }

        public decimal DiscountPercentage
        {
            get { return discountPercentage; }
            set { discountPercentage = value; }
        }

        public decimal LocalPrice
        {
            get { return localPrice; }
            set { localPrice = value; }
        }

        /// <summary>
        /// Treated by EstimatedLandedCost as a percentage added on top of localPrice.
        /// </summary>
        public decimal LandedCostFactor
        {
            get { return landedCostFactor; }
            set { landedCostFactor = value; }
        }

        /// <summary>
        /// Read-only and recomputed on every read. The bracket is evaluated first, then multiplied
        /// by localPrice. For example, localPrice 200 with factor 15 gives 200 * (115 / 100) = 230.
        /// A factor of 0 returns localPrice unchanged, a negative factor lowers it, and -100 gives
        /// 0. Decimal arithmetic keeps 115 / 100 exact at 1.15.
        /// </summary>
        public decimal EstimatedLandedCost
        {
            get { return localPrice * ((landedCostFactor + 100) / 100); }
        }
    }

    /// <summary>
    /// One image of an item, held in InventoryItem.ItemImages.
    /// </summary>
    internal class ItemImage
    {
        private int id;
        /// <summary>
        /// Data is a plain string that starts empty. This class does not parse or check its
        /// contents.
        /// </summary>
        private string data = string.Empty;
        /// <summary>
        /// Nothing here stops several images in one list from having isDefault set, so readers must
        /// decide how to pick one.
        /// </summary>
        private bool isDefault;

        public int ID
        {
            get { return id; }
            set { id = value; }
        }

        public string Data
        {
            get { return data; }
            set { data = value; }
        }

        public bool IsDefault
        {
            get { return isDefault; }
            set { isDefault = value; }
        }

        public ItemImage()
        {
        }
    }
    /// <summary>
    /// The stock of an item at one location, as held in tblInvExt. It is held in
    /// InventoryItem.ItemLocations.
    /// </summary>
    internal class ItemLocation
    {
        /// <summary>
        /// The location is named by a plain string. This class has no link to InvLoc, so matching
        /// is left to the caller.
        /// </summary>
        private string name = string.Empty;
        private decimal quantityAvailable;
        private decimal quantityAllocated;
        private decimal onHandQuantity;
        private decimal onHandValue;
        private decimal quantityOnPurchaseOrder;
        private decimal openingQuantity;
        private decimal openingValue;
        /// <summary>
        /// An int, as in InventoryItem, while maxLevel and minLevel beside it are decimals. Nothing
        /// checks that minLevel is not above maxLevel.
        /// </summary>
        private int reorderQuantity;
        private decimal maxLevel;
        private decimal minLevel;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public decimal QuantityAvailable
        {
            get { return quantityAvailable; }
            set { quantityAvailable = value; }
        }

        public decimal QuantityAllocated
        {
            get { return quantityAllocated; }
            set { quantityAllocated = value; }
        }

        public decimal OnHandQuantity
        {
            get { return onHandQuantity; }
            set { onHandQuantity = value; }
        }

        public decimal OnHandValue
        {
            get { return onHandValue; }
            set { onHandValue = value; }
        }

        public decimal QuantityOnPurchaseOrder
        {
            get { return quantityOnPurchaseOrder; }
            set { quantityOnPurchaseOrder = value; }
        }

        public decimal OpeningQuantity
        {
            get { return openingQuantity; }
            set { openingQuantity = value; }
        }

        public decimal OpeningValue
        {
            get { return openingValue; }
            set { openingValue = value; }
        }

        public int ReorderQuantity
        {
            get { return reorderQuantity; }
            set { reorderQuantity = value; }
        }

        public decimal MaxLevel
        {
            get { return maxLevel; }
            set { maxLevel = value; }
        }

        public decimal MinLevel
        {
            get { return minLevel; }
            set { minLevel = value; }
        }
    }

    /// <summary>
    /// The selling price of an item on one pricelist, as held in tblInvPrice. It is held in
    /// InventoryItem.ItemPricelists.
    /// </summary>
    internal class ItemPricelist
    {
        /// <summary>
        /// A pricelist is identified by its name string, and duplicate names in one item's list are
        /// not prevented.
        /// </summary>
        private string name = string.Empty;
        /// <summary>
        /// Starts at zero. It is separate from InventoryItem.Selling and from vendor prices.
        /// </summary>
        private decimal sellingPrice;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public decimal SellingPrice
        {
            get { return sellingPrice; }
            set { sellingPrice = value; }
        }
    }

    /// <summary>
    /// A location as named in the request, with its account set and bins. It is separate from
    /// ItemLocation, which carries stock figures.
    /// </summary>
    internal class InvLoc
    {

        private string name = string.Empty;
        private string accountSet = string.Empty;
        private bool isDefaultLocation;

        /// <summary>
        /// The public name LocationName reads and writes the field called name.
        /// </summary>
        public string LocationName
        {
            get { return name; }
            set { name = value; }
        }

        public string AccountSet
        {
            get { return accountSet; }
            set { accountSet = value; }
        }

        /// <summary>
        /// A per-location flag; nothing here limits one item's Locations to a single default.
        /// </summary>
        public bool IsDefaultLocation
        {
            get { return isDefaultLocation; }
            set { isDefaultLocation = value; }
        }
        /// <summary>
        /// The bins named for the location; empty when it names none.
        /// </summary>
        public List<InvBin> Bins { get; set; } = new List<InvBin>();

        public InvLoc()
        {
        }
    }
    /// <summary>
    /// One bin within an InvLoc, held in InvLoc.Bins.
    /// </summary>
    internal class InvBin
    {
        private string binCode = string.Empty;

        /// <summary>
        /// As with locations, several bins in one list may have this set; this class does not
        /// choose between them.
        /// </summary>
        private bool isDefaultBin;

        public string BinCode
        {
            get { return binCode; }
            set { binCode = value; }
        }

        public bool IsDefaultBin
        {
            get { return isDefaultBin; }
            set { isDefaultBin = value; }
        }

        public InvBin()
        {
        }
    }
}

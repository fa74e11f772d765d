/*
 * Holds one document line as plain data: the item, quantity and units, prices and totals with and
 * without tax, a parallel set of F-suffixed amounts, tax data, free-text slots, stock and cost
 * figures, and links to a vendor, a sales person and bins. Nearly every member is a field-backed
 * property that stores what it is given. Three members compute instead: LineDiscountAmt negates on
 * set, LineDiscountAmtF derives a negative discount, and Markup derives a percentage. Nothing
 * recalculates totals when a price, quantity or tax field changes, so callers must keep the
 * figures consistent.
 */
using NorreLio.Classes;
using NorreLio.Integration.AP;
using System;
using System.Data.SqlClient;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// The only checks in this class are the StandardCost test in Markup and the LineDiscountPerc
    /// test in LineDiscountAmtF. Assigning one amount never adjusts another.
    /// </summary>
    internal class DocumentLine
    {
        private int lineNumber;
        public int LineNumber
        {
            get { return lineNumber; }
            set { lineNumber = value; }
        }

        private InventoryItem part;
        public InventoryItem Part
        {
            get { return part; }
            set { part = value; }
        }

        private string location = string.Empty;
        public string Location
        {
            get { return location; }
            set { location = value; }
        }

        /// <summary>
        /// Starts at 1, so a line built without a quantity counts one unit.
        /// </summary>
        private decimal quantity = 1.0m;
        public decimal Quantity
        {
            get { return quantity; }
            set { quantity = value; }
        }

        private string unitOfMeasure = string.Empty;
        public string UnitOfMeasure
        {
            get { return unitOfMeasure; }
            set { unitOfMeasure = value; }
        }

        /// <summary>
        /// Also starts at 1. It is a separate field, so changing Quantity later does not change it.
        /// </summary>
        private decimal quantityRemain = 1.0m;
        public decimal QuantityRemain
        {
            get { return quantityRemain; }
            set { quantityRemain = value; }
        }

        /// <summary>
        /// Defaults to ITEM, which ItemTypes numbers 1.
        /// </summary>
        private ItemTypes type = ItemTypes.ITEM;
        public ItemTypes Type
        {
            get { return type; }
            set { type = value; }
        }

        /// <summary>
        /// Only a flag. No member here reads it, so setting it does not convert between the Excl
        /// and Incl prices.
        /// </summary>
        private bool isPriceTaxInclusive;
        public bool IsPriceTaxInclusive
        {
            get { return isPriceTaxInclusive; }
            set { isPriceTaxInclusive = value; }
        }

        private decimal unitPriceExcl;
        public decimal UnitPriceExcl
        {
            get { return unitPriceExcl; }
            set { unitPriceExcl = value; }
        }

        /// <summary>
        /// The class never checks that LineTotalExcl plus LineTaxAmt equals LineTotalIncl. The
        /// caller keeps the three in step.
        /// </summary>
        private decimal lineTotalExcl;
        public decimal LineTotalExcl
        {
            get { return lineTotalExcl; }
            set { lineTotalExcl = value; }
        }

        private decimal lineTaxAmt;
        public decimal LineTaxAmt
        {
            get { return lineTaxAmt; }
            set { lineTaxAmt = value; }
        }

        private decimal unitPriceIncl;
        public decimal UnitPriceIncl
        {
            get { return unitPriceIncl; }
            set { unitPriceIncl = value; }
        }

        private decimal lineTotalIncl;
        public decimal LineTotalIncl
        {
            get { return lineTotalIncl; }
            set { lineTotalIncl = value; }
        }

        private string taxCode = string.Empty;
        public string TaxCode
        {
            get { return taxCode; }
            set { taxCode = value; }
        }

        /// <summary>
        /// The setter keeps the array reference, so later changes to the caller's array show
        /// through this property.
        /// </summary>
        private byte[] taxObject;
        public byte[] TaxObject
        {
            get { return taxObject; }
            set { taxObject = value; }
        }

        private string currencyCode = string.Empty;
        public string CurrencyCode
        {
            get { return currencyCode; }
            set { currencyCode = value; }
        }

        /// <summary>
        /// No member here reads this flag. The F-suffixed amounts are stored whether it is true or
        /// false.
        /// </summary>
        private bool isForeign;
        public bool IsForeign
        {
            get { return isForeign; }
            set { isForeign = value; }
        }

        /// <summary>
        /// The F-suffixed amounts mirror the unsuffixed ones. The only link between the two sets in
        /// this class is that LineDiscountAmtF is computed from LineTotalExclF.
        /// </summary>
        private decimal unitPriceExclF;
        public decimal UnitPriceExclF
        {
            get { return unitPriceExclF; }
            set { unitPriceExclF = value; }
        }

        private decimal lineTotalExclF;
        public decimal LineTotalExclF
        {
            get { return lineTotalExclF; }
            set { lineTotalExclF = value; }
        }

        private decimal lineTaxAmtF;
        public decimal LineTaxAmtF
        {
            get { return lineTaxAmtF; }
            set { lineTaxAmtF = value; }
        }

        private decimal unitPriceInclF;
        public decimal UnitPriceInclF
        {
            get { return unitPriceInclF; }
            set { unitPriceInclF = value; }
        }

        private decimal lineTotalInclF;
        public decimal LineTotalInclF
        {
            get { return lineTotalInclF; }
            set { lineTotalInclF = value; }
        }

        /// <summary>
        /// InvField01 to InvField06 and LineField01 to LineField12 are free string slots. Each
        /// starts empty rather than null.
        /// </summary>
        private string invField01 = string.Empty;
        public string InvField01
        {
            get { return invField01; }
            set { invField01 = value; }
        }

        private string invField02 = string.Empty;
        public string InvField02
        {
            get { return invField02; }
            set { invField02 = value; }
        }

        private string invField03 = string.Empty;
        public string InvField03
        {
            get { return invField03; }
            set { invField03 = value; }
        }

        private string invField04 = string.Empty;
        public string InvField04
        {
            get { return invField04; }
            set { invField04 = value; }
        }

        private string invField05 = string.Empty;
        public string InvField05
        {
            get { return invField05; }
            set { invField05 = value; }
        }

        private string invField06 = string.Empty;
        public string InvField06
        {
            get { return invField06; }
            set { invField06 = value; }
        }

        private string lineField01 = string.Empty;
        public string LineField01
        {
            get { return lineField01; }
            set { lineField01 = value; }
        }

        private string lineField02 = string.Empty;
        public string LineField02
        {
            get { return lineField02; }
            set { lineField02 = value; }
        }

        private string lineField03 = string.Empty;
        public string LineField03
        {
            get { return lineField03; }
            set { lineField03 = value; }
        }

        private string lineField04 = string.Empty;
        public string LineField04
        {
            get { return lineField04; }
            set { lineField04 = value; }
        }

        private string lineField05 = string.Empty;
        public string LineField05
        {
            get { return lineField05; }
            set { lineField05 = value; }
        }

        private string lineField06 = string.Empty;
        public string LineField06
        {
            get { return lineField06; }
            set { lineField06 = value; }
        }

        private string lineField07 = string.Empty;
        public string LineField07
        {
            get { return lineField07; }
            set { lineField07 = value; }
        }

        private string lineField08 = string.Empty;
        public string LineField08
        {
            get { return lineField08; }
            set { lineField08 = value; }
        }

        private string lineField09 = string.Empty;
        public string LineField09
        {
            get { return lineField09; }
            set { lineField09 = value; }
        }

        private string lineField10 = string.Empty;
        public string LineField10
        {
            get { return lineField10; }
            set { lineField10 = value; }
        }

        private string lineField11 = string.Empty;
        public string LineField11
        {
            get { return lineField11; }
            set { lineField11 = value; }
        }

        private string lineField12 = string.Empty;
        public string LineField12
        {
            get { return lineField12; }
            set { lineField12 = value; }
        }

        /// <summary>
        /// Read as a whole-number percentage: LineDiscountAmtF divides it by 100, so 15 means 15%.
        /// </summary>
        private decimal lineDiscountPerc;
        public decimal LineDiscountPerc
        {
            get { return lineDiscountPerc; }
            set { lineDiscountPerc = value; }
        }

        private decimal lineDiscountAmt;
        public decimal LineDiscountAmt
        {
            get { return lineDiscountAmt; }
            // Stores the negative of the assigned value. For example, setting 10 makes the getter
            // return -10. Assigning the getter's result back flips it to +10, so copy the field
            // value only once.
            set { lineDiscountAmt = (value * -1); }
        }

        /// <summary>
        /// Foreign currency discount amount
        /// </summary>
        public decimal LineDiscountAmtF
        {
            // Computed on every read and has no setter. If LineDiscountPerc is 15 and
            // LineTotalExclF is 200, then 200 × 0.15 = 30 and the getter returns -30. A percentage
            // of zero or below gives zero. It ignores LineDiscountAmt, so the two can disagree.
            get
            {
                decimal discount = 0.0M;
                if (lineDiscountPerc > 0)
                {
                    discount = (lineTotalExclF * (lineDiscountPerc / 100));
                }
                return discount * -1;
            }
        }

        private bool isVATDiscount;
        public bool IsVATDiscount
        {
            get { return isVATDiscount; }
            set { isVATDiscount = value; }
        }

        private bool isDelCost;
        public bool IsDelCost
        {
            get { return isDelCost; }
            set { isDelCost = value; }
        }

        /// <summary>
        /// StockQuantity and StockQuantityRemaining also default to 1 and are independent of
        /// Quantity.
        /// </summary>
        private decimal stockQuantity = 1.0m;
        public decimal StockQuantity
        {
            get { return stockQuantity; }
            set { stockQuantity = value; }
        }

        private string stockUnitOfMeasure = string.Empty;
        public string StockUnitOfMeasure
        {
            get { return stockUnitOfMeasure; }
            set { stockUnitOfMeasure = value; }
        }

        private decimal stockQuantityRemaining = 1.0m;
        public decimal StockQuantityRemaining
        {
            get { return stockQuantityRemaining; }
            set { stockQuantityRemaining = value; }
        }

        /// <summary>
        /// StandardCost, LastPPUnit and CostOfGoodsSold start at zero. A zero StandardCost makes
        /// Markup return zero.
        /// </summary>
        private decimal standardCost = 0.0m;
        public decimal StandardCost
        {
            get { return standardCost; }
            set { standardCost = value; }
        }

        private decimal lastPPUnit = 0.0m;
        public decimal LastPPUnit
        {
            get { return lastPPUnit; }
            set { lastPPUnit = value; }
        }

        private decimal costOfGoodsSold = 0.0m;
        public decimal CostOfGoodsSold
        {
            get { return costOfGoodsSold; }
            set { costOfGoodsSold = value; }
        }

        /// <summary>
        /// Null until set, like Part, Vendor and SalesPerson, so readers must allow for a missing
        /// value.
        /// </summary>
        private clTaxLine taxLine = null;
        public clTaxLine TaxLine
        {
            get { return taxLine; }
            set { taxLine = value; }
        }

        public decimal Markup
        {
            // Markup is the percentage over standard cost. With a cost of 80 and a UnitPriceExcl
            // of 100, (100 − 80) / 80 × 100 = 25. The zero-cost branch avoids dividing by zero. A
            // price below cost gives a negative result.
            get
            {
                if (StandardCost != 0)
                {
                    return (((unitPriceExcl - standardCost) / standardCost) * 100);
                }
                else
                {
                    return 0;
                }
            }
        }

        private Vendor vendor;
        public Vendor Vendor
        {
            get { return vendor; }
            set { vendor = value; }
        }

        private SalesPerson salesPerson;
        public SalesPerson SalesPerson
        {
            get { return salesPerson; }
            set { salesPerson = value; }
        }

        /// <summary>
        /// Unlike Quantity, the sales order quantities start at 0.
        /// </summary>
        private decimal salesOrderQuantity = 0;
        public decimal SalesOrderQuantity
        {
            get { return salesOrderQuantity; }
            set { salesOrderQuantity = value; }
        }

        private decimal salesOrderQuantityRemaining = 0;
        public decimal SalesOrderQuantityRemaining
        {
            get { return salesOrderQuantityRemaining; }
            set { salesOrderQuantityRemaining = value; }
        }

        private string partExtendedDesc = string.Empty;
        public string PartExtendedDesc
        {
            get { return partExtendedDesc; }
            set { partExtendedDesc = value; }
        }

        private decimal buyoutCost = 0.0m;
        public decimal BuyoutCost
        {
            get { return buyoutCost; }
            set { buyoutCost = value; }
        }

        private decimal itemweight = 0m;
        public decimal ItemWeight
        {
            get { return itemweight; }
            set { itemweight = value; }
        }

        private decimal volumetricweight = 0m;
        public decimal VolumetricWeight
        {
            get { return volumetricweight; }
            set { volumetricweight = value; }
        }

        /// <summary>
        /// Starts as an empty list, so callers can add bins without creating one. It is null only
        /// if null is assigned.
        /// </summary>
        private clInvExtBinList binIds = new clInvExtBinList();
        public clInvExtBinList BinIds
        {
            get { return binIds; }
            set { binIds = value; }
        }

        /// <summary>
        /// A separate flag. It is not derived from LineDiscountPerc or LineDiscountAmt.
        /// </summary>
        private bool isDiscountLine;
        public bool IsDiscountLine
        {
            get { return isDiscountLine; }
            set { isDiscountLine = value; }
        }
    }
}

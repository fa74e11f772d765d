/*
 * Holds a stock adjustment as plain values: an Adjustment header with a list of AdjustmentLine
 * objects, each line carrying its own part, quantity, unit cost and amount. The shown properties
 * store and return what they are given, with no validation and no totals worked out from the
 * lines.
 */
using System;
using System.Collections.Generic;

namespace NorreLio.Integration.Inv
{
    /// <summary>
    /// Stock adjustment header at one location (tblInvAdjDoc); Lines is filled by
    /// Adjustments.GetDetails and GetAllItems.
    /// </summary>
    class Adjustment : Base
    {
        string docNumber = string.Empty;
        /// <summary>
        /// Captured when the object is built, so a new adjustment defaults to that day's date with
        /// the time part at midnight.
        /// </summary>
        DateTime journalDate = DateTime.Today;
        string userName = string.Empty;
        string location = string.Empty;
        string comment = string.Empty;
        string accountNumber = string.Empty;
        /// <summary>
        /// Set independently of Lines; adding, removing or changing lines does not update it.
        /// </summary>
        decimal total = 0;
        int department = 0;
        /// <summary>
        /// Starts as an empty list, so Lines is never null unless a caller assigns null through the
        /// setter.
        /// </summary>
        List<AdjustmentLine> lines = new List<AdjustmentLine>();

        public string DocNumber
        {
            get { return docNumber; }
            set { docNumber = value; }
        }

        public DateTime JournalDate
        {
            get { return journalDate; }
            set { journalDate = value; }
        }

        public string UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public string Location
        {
            get { return location; }
            set { location = value; }
        }

        public string Comment
        {
            get { return comment; }
            set { comment = value; }
        }

        public string AccountNumber
        {
            get { return accountNumber; }
            set { accountNumber = value; }
        }

        public decimal Total
        {
            get { return total; }
            set { total = value; }
        }

        public int Department
        {
            get { return department; }
            set { department = value; }
        }

        public List<AdjustmentLine> Lines
        {
            get { return lines; }
            set { lines = value; }
        }

        public Adjustment()
        {
        }

        /// <summary>
        /// Sets only the document number; every other field keeps its initializer value.
        /// </summary>
        public Adjustment(string DocumentNumber)
        {
            docNumber = DocumentNumber;
        }
    }

    /// <summary>
    /// One adjustment line (tblInvAdjDocDT): the quantity added, or taken off when negative, at a
    /// unit cost.
    /// </summary>
    class AdjustmentLine : Base
    {
        /// <summary>
        /// Starts at 0; nothing in this class numbers lines automatically.
        /// </summary>
        int lineNo = 0;
        string partNumber = string.Empty;
        decimal quantity = 0;
        decimal unitCost = 0;
        /// <summary>
        /// Stored as given, not computed from Quantity and UnitCost.
        /// </summary>
        decimal amount = 0;

        public int LineNo
        {
            get { return lineNo; }
            set { lineNo = value; }
        }

        public string PartNumber
        {
            get { return partNumber; }
            set { partNumber = value; }
        }

        public decimal Quantity
        {
            get { return quantity; }
            set { quantity = value; }
        }

        public decimal UnitCost
        {
            get { return unitCost; }
            set { unitCost = value; }
        }

        public decimal Amount
        {
            get { return amount; }
            set { amount = value; }
        }
    }
}

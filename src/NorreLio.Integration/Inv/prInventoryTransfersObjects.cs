/*
 * Holds an inventory transfer and its lines as filled by Transfers.GetDetails. Fields start from
 * defaults, so strings and the line list are never null on a new object; Part and ExistingIA start
 * null.
 */
using System;
using System.Collections.Generic;

namespace NorreLio.Integration.Inv
{
    class Transfer : Base
    {
        string docNumber = string.Empty;
        /// <summary>
        /// Set at construction, so a transfer with no header row reports its creation day.
        /// </summary>
        DateTime journalDate = DateTime.Today;
        string userName = string.Empty;
        string fromLocation = string.Empty;
        string toLocation = string.Empty;
        string comment = string.Empty;
        /// <summary>
        /// GetDetails never sets this, so a loaded transfer keeps it empty.
        /// </summary>
        string accountNumber = "";
        decimal total = 0;
        int department = 0;
        /// <summary>
        /// Starts empty, so Lines can be iterated without a null check unless null is assigned.
        /// </summary>
        List<TransferLine> lines = new List<TransferLine>();

        Transfer existingIA = null;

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

        public string FromLocation
        {
            get { return fromLocation; }
            set { fromLocation = value; }
        }

        public string ToLocation
        {
            get { return toLocation; }
            set { toLocation = value; }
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

        public List<TransferLine> Lines
        {
            get { return lines; }
            set { lines = value; }
        }

        public Transfer ExistingIA
        {
            get { return existingIA; }
            set { existingIA = value; }
        }

        public Transfer()
        {
        }

        public Transfer(string DocumentNumber)
        {
            docNumber = DocumentNumber;
        }
    }

    /// <summary>
    /// GetDetails leaves Part null, so only PartNumber identifies the item after a load.
    /// </summary>
    class TransferLine : Base
    {
        int lineNo = 0;
        string partNumber = string.Empty;
        InventoryItem part;
        /// <summary>
        /// Both bin IDs stay 0 when the basic line query was used.
        /// </summary>
        long fromBin = 0;
        long toBin = 0;
        string stockUnit = string.Empty;
        decimal quantity = 0;
        decimal unitCost = 0;
        /// <summary>
        /// Copied from decAmount as stored; it is not computed here from Quantity times UnitCost.
        /// </summary>
        decimal amount = 0;
        /// <summary>
        /// Each line gets its own collection instance.
        /// </summary>
        Classes.clSerialNumbers serialNumbers = new Classes.clSerialNumbers();

        public int LineNo
        {
            get { return lineNo; }
            set { lineNo = value; }
        }

        public InventoryItem Part
        {
            get { return part; }
            set { part = value; }
        }

        public string PartNumber
        {
            get { return partNumber; }
            set { partNumber = value; }
        }

        public long FromBin
        {
            get { return fromBin; }
            set { fromBin = value; }
        }

        public long ToBin
        {
            get { return toBin; }
            set { toBin = value; }
        }

        public string StockUnit
        {
            get { return stockUnit; }
            set { stockUnit = value; }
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

        public Classes.clSerialNumbers SerialNumbers
        {
            get { return serialNumbers; }
            set { serialNumbers = value; }
        }
    }
}

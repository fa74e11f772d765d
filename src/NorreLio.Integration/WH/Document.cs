/*
 * Holds a document and its lines as plain property bags with no validation or behaviour. A
 * Document carries header fields and a mutable list of DocumentLine items, each naming an
 * inventory part, a picked quantity, a location, a unit and a bin list. DocumentLineSerialNumbers
 * stores serial or lot details apart from the lines. Each property simply reads or writes its
 * backing field, so callers can fill objects in any order.
 */
using System;
using System.Collections.Generic;
using NorreLio;
using NorreLio.Classes;
using NorreLio.Integration;

namespace NorreLio.Integration.WH
{
    class Document : Base
    {
        private DocumentTypes documentType;
        private string userName = string.Empty;
        private string documentNumber = string.Empty;
        private string soNumber = string.Empty;
        /// <summary>
        /// Set at construction to today's local date at midnight, so it records the creation day,
        /// not a timestamp, unless a caller overwrites it.
        /// </summary>
        private DateTime systemDate = DateTime.Today;
        /// <summary>
        /// Starts at Common.DefaultDate and is independent of SystemDate; nothing here copies one
        /// into the other.
        /// </summary>
        private DateTime documentDate = Common.DefaultDate;
        private string notes = string.Empty;
        /// <summary>
        /// Created empty with each Document so callers can append lines without a null check; the
        /// setter can still replace the list, including with null.
        /// </summary>
        private List<DocumentLine> lines = new List<DocumentLine>();

        public DocumentTypes DocumentType
        {
            get { return this.documentType; }
            set { this.documentType = value; }
        }

        public string UserName
        {
            get { return this.userName; }
            set { this.userName = value; }
        }

        public string DocumentNumber
        {
            get { return this.documentNumber; }
            set { this.documentNumber = value; }
        }

        public DateTime SystemDate
        {
            get { return this.systemDate; }
            set { this.systemDate = value; }
        }

        public DateTime DocumentDate
        {
            get { return this.documentDate; }
            set { this.documentDate = value; }
        }

        public string Notes
        {
            get { return this.notes; }
            set { this.notes = value; }
        }

        public List<DocumentLine> Lines
        {
            get { return this.lines; }
            set { this.lines = value; }
        }
    }

    class DocumentLine
    {
        private int lineNumber;
        /// <summary>
        /// Null until assigned, and no code in this class checks it.
        /// </summary>
        private InventoryItem part;
        private decimal picked;
        private string location = string.Empty;
        private string unitOfMeasure = string.Empty;
        /// <summary>
        /// Each line gets its own new bin list, so two lines share one only if a caller assigns the
        /// same instance through BinIds.
        /// </summary>
        private clInvExtBinList binIds = new clInvExtBinList();

        public int LineNumber
        {
            get { return this.lineNumber; }
            set { this.lineNumber = value; }
        }

        public InventoryItem Part
        {
            get { return this.part; }
            set { this.part = value; }
        }

        public decimal Picked
        {
            get { return this.picked; }
            set { this.picked = value; }
        }

        public string Location
        {
            get { return this.location; }
            set { this.location = value; }
        }

        public string UnitOfMeasure
        {
            get { return this.unitOfMeasure; }
            set { this.unitOfMeasure = value; }
        }

        public clInvExtBinList BinIds
        {
            get { return this.binIds; }
            set { this.binIds = value; }
        }
    }

    /// <summary>
    /// Has no reference to a DocumentLine; LineNumber is the only value it shares with one, and
    /// nothing here checks that a matching line exists.
    /// </summary>
    class DocumentLineSerialNumbers
    {
        string serialNumber = "";
        int lineNumber;
        decimal quantity;
        string unit = "";
        int id;
        /// <summary>
        /// Expires and ExpiryDate are set separately, and nothing here requires a non-empty date
        /// when the flag is true.
        /// </summary>
        bool expires;
        /// <summary>
        /// Kept as text and empty by default, with no date parsing or format check in this class.
        /// </summary>
        string expiryDate = "";
        int serialLotType;

        public int LineNumber
        {
            get { return this.lineNumber; }
            set { this.lineNumber = value; }
        }

        public string SerialNumber
        {
            get { return this.serialNumber; }
            set { this.serialNumber = value; }
        }

        public decimal Quantity
        {
            get { return this.quantity; }
            set { this.quantity = value; }
        }

        public string Unit
        {
            get { return this.unit; }
            set { this.unit = value; }
        }

        public int ID
        {
            get { return this.id; }
            set { this.id = value; }
        }

        public bool Expires
        {
            get { return this.expires; }
            set { this.expires = value; }
        }

        public string ExpiryDate
        {
            get { return this.expiryDate; }
            set { this.expiryDate = value; }
        }

        public int SerialLotType
        {
            get { return this.serialLotType; }
            set { this.serialLotType = value; }
        }
    }
}

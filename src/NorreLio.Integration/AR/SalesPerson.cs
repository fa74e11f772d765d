/*
 * Holds one sales person record as field-backed properties: contact details, YTD sales, an
 * inactive flag, dates, notes, a Guid, country data, social handles and a picture.
 * SalesPersons.GetDetails fills an instance from the database, and SalesPersons.Save writes one
 * back, matching rows on SalesName.
 */
using System;
using System.Data.SqlClient;
using NorreLio.Classes;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// SalesName is the key that SalesPersons uses for both lookup and update.
    /// </summary>
    internal class SalesPerson : Base
    {
        public SalesPerson()
        {
        }

        /// <summary>
        /// Sets only the name. Every other field keeps its default until GetDetails or the caller
        /// fills it.
        /// </summary>
        public SalesPerson(string name)
        {
            this.salesName = name;
        }

        private string salesName = string.Empty;
        public string SalesName
        {
            get { return salesName; }
            set { salesName = value; }
        }

        private string street1 = string.Empty;
        public string Street1
        {
            get { return street1; }
            set { street1 = value; }
        }

        private string street2 = string.Empty;
        public string Street2
        {
            get { return street2; }
            set { street2 = value; }
        }

        private string city = string.Empty;
        public string City
        {
            get { return city; }
            set { city = value; }
        }

        private string province = string.Empty;
        public string Province
        {
            get { return province; }
            set { province = value; }
        }

        private string postal = string.Empty;
        public string Postal
        {
            get { return postal; }
            set { postal = value; }
        }

        private string phoneNumber = string.Empty;
        public string PhoneNumber
        {
            get { return phoneNumber; }
            set { phoneNumber = value; }
        }

        private string cellNumber = string.Empty;
        public string CellNumber
        {
            get { return cellNumber; }
            set { cellNumber = value; }
        }

        private string faxNumber = string.Empty;
        public string FaxNumber
        {
            get { return faxNumber; }
            set { faxNumber = value; }
        }

        private string email = string.Empty;
        public string Email
        {
            get { return email; }
            set { email = value; }
        }

        private decimal ytdSales = 0.0m;
        public decimal YTDSales
        {
            get { return ytdSales; }
            set { ytdSales = value; }
        }

        private bool inActive = false;
        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        /// <summary>
        /// Captures the moment of construction. Save writes the current time to dteUpdated instead
        /// of this value.
        /// </summary>
        private DateTime updated = DateTime.Now;
        public DateTime Updated
        {
            get { return updated; }
            set { updated = value; }
        }

        /// <summary>
        /// Defaults to today's date. Save writes it as dteSince.
        /// </summary>
        private DateTime since = DateTime.Today;
        public DateTime Since
        {
            get { return since; }
            set { since = value; }
        }

        private string notes = string.Empty;
        public string Notes
        {
            get { return notes; }
            set { notes = value; }
        }

        /// <summary>
        /// Each new instance gets a fresh Guid. Save sends it only on insert.
        /// </summary>
        private Guid id = Guid.NewGuid();
        public Guid ID
        {
            get { return id; }
            set { id = value; }
        }

        private string country = string.Empty;
        public string Country
        {
            get { return country; }
            set { country = value; }
        }

        private string countryCode = string.Empty;
        public string CountryCode
        {
            get { return countryCode; }
            set { countryCode = value; }
        }

        private string facebook = string.Empty;
        public string Facebook
        {
            get { return facebook; }
            set { facebook = value; }
        }

        private string linkedIn = string.Empty;
        public string LinkedIn
        {
            get { return linkedIn; }
            set { linkedIn = value; }
        }

        private string skype = string.Empty;
        public string Skype
        {
            get { return skype; }
            set { skype = value; }
        }

        /// <summary>
        /// Null means no picture. Save writes a database NULL in that case, and GetDetails leaves
        /// it null when the column is NULL.
        /// </summary>
        private byte[] image;
        public byte[] Image
        {
            get { return image; }
            set { image = value; }
        }
    }
}

/*
 * Vendor is a large property bag for a supplier record, and Vendors.GetDetails fills it from
 * tblVendors by vendor name on the caller's connection and optional transaction. The row is read
 * by column position, and the tender, term and category codes are held aside until the reader
 * closes. They are then resolved through other lookups on the same connection. When no row
 * matches, the call applies module defaults for tender, term, currency and tax code instead. Tax
 * exemptions come from a second query in either case, and the connection is closed only if this
 * call opened it.
 */
using System;
using System.Linq;
using System.Data;
using NorreLio.Classes;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// Defin the basics of vendors 
    /// </summary>
    internal class Vendor : Base
    {
        /// <summary>
        /// Every string field starts as an empty string, so a vendor that was never loaded still
        /// gives Length checks a value rather than null. The reference-typed fields Category, Term
        /// and TenderType start as null.
        /// </summary>
        private string custName = string.Empty;
        private string number = string.Empty;
        private string name = string.Empty;
        private string street1 = string.Empty;
        private string street2 = string.Empty;
        private string city = string.Empty;
        private string province = string.Empty;
        private string postal = string.Empty;
        private string phoneNumber = string.Empty;
        private string cellNumber = string.Empty;
        private string faxNumber = string.Empty;
        private string emailMain = string.Empty;
        private string vatNumber = string.Empty;
        private string ckNumber = string.Empty;
        private decimal balanceDue;
        private decimal ytdPurchases;
        private decimal openOrders;
        /// <summary>
        /// A new vendor defaults to EMAIL delivery, with Updated set to the creation moment and
        /// Since to the creation date. The loader overwrites all three from the row when the vendor
        /// exists.
        /// </summary>
        private DeliveryMethods deliveryMethod = DeliveryMethods.EMAIL;
        private VendorType vendorType;
        private string expenseAccount = string.Empty;
        private bool inActive;
        private DateTime updated = DateTime.Now;
        private string contact = string.Empty;
        private string field01 = string.Empty;
        private string field02 = string.Empty;
        private string field03 = string.Empty;
        private string field04 = string.Empty;
        private string field05 = string.Empty;
        private string field06 = string.Empty;
        private string taxCode = string.Empty;
        private DateTime since = DateTime.Today;
        private string notes = string.Empty;
        /// <summary>
        /// Each instance gets a fresh GUID at construction. GetDetails does not overwrite it, so
        /// two loads of the same vendor carry different ID values.
        /// </summary>
        private Guid id = Guid.NewGuid();
        private Category category;
        private string country = string.Empty;
        private Term term;
        private int department;
        private string currencyCode = string.Empty;
        /// <summary>
        /// The F balance fields are not filled by GetDetails and stay zero; only BalanceDue,
        /// YTDPurchases and OpenOrders come from columns 12 to 14.
        /// </summary>
        private decimal balanceDueF;
        private decimal ytdPurchasesF;
        private decimal openOrdersF;
        private string countryCode = string.Empty;
        private string field07 = string.Empty;
        private string field08 = string.Empty;
        private string field09 = string.Empty;
        private string field10 = string.Empty;
        private string field11 = string.Empty;
        private string field12 = string.Empty;
        private TenderType tenderType;
        private decimal tradeDiscount;
        private bool withHoldingTax;
        private string withHoldingTaxCode = string.Empty;
        private bool invoiceWorkflowNew;
        private bool invoiceWorkflowDA;
        private bool invoiceWorkflowSO;
        private string webSite = string.Empty;
        private bool invWorkflowNew;
        private bool invWorkflowGRV;
        private bool invWorkflowPO;

        /// <summary>
        ///  Integration compatibility field - not for real storage in the accounting tables
        /// </summary>
        public string CustName
        {
            get { return custName; }
            set { custName = value; }
        }

        public string Number
        {
            get { return number; }
            set { number = value; }
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string Street1
        {
            get { return street1; }
            set { street1 = value; }
        }

        public string Street2
        {
            get { return street2; }
            set { street2 = value; }
        }

        public string City
        {
            get { return city; }
            set { city = value; }
        }

        public string Province
        {
            get { return province; }
            set { province = value; }
        }

        public string Postal
        {
            get { return postal; }
            set { postal = value; }
        }

        public string PhoneNumber
        {
            get { return phoneNumber; }
            set { phoneNumber = value; }
        }

        public string CellNumber
        {
            get { return cellNumber; }
            set { cellNumber = value; }
        }

        public string FaxNumber
        {
            get { return faxNumber; }
            set { faxNumber = value; }
        }

        public string EmailMain
        {
            get { return emailMain; }
            set { emailMain = value; }
        }

        public string VATNumber
        {
            get { return vatNumber; }
            set { vatNumber = value; }
        }

        public string CKNumber
        {
            get { return ckNumber; }
            set { ckNumber = value; }
        }

        public decimal BalanceDue
        {
            get { return balanceDue; }
            set { balanceDue = value; }
        }

        public decimal YTDPurchases
        {
            get { return ytdPurchases; }
            set { ytdPurchases = value; }
        }

        public decimal OpenOrders
        {
            get { return openOrders; }
            set { openOrders = value; }
        }

        public DeliveryMethods DeliveryMethod
        {
            get { return deliveryMethod; }
            set { deliveryMethod = value; }
        }

        public VendorType VendorType
        {
            get { return vendorType; }
            set { vendorType = value; }
        }

        public string ExpenseAccount
        {
            get { return expenseAccount; }
            set { expenseAccount = value; }
        }

        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        public DateTime Updated
        {
            get { return updated; }
            set { updated = value; }
        }

        public string Contact
        {
            get { return contact; }
            set { contact = value; }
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

        public string Field07
        {
            get { return field07; }
            set { field07 = value; }
        }

        public string Field08
        {
            get { return field08; }
            set { field08 = value; }
        }

        public string Field09
        {
            get { return field09; }
            set { field09 = value; }
        }

        public string Field10
        {
            get { return field10; }
            set { field10 = value; }
        }

        public string Field11
        {
            get { return field11; }
            set { field11 = value; }
        }

        public string Field12
        {
            get { return field12; }
            set { field12 = value; }
        }

        public string TaxCode
        {
            get { return taxCode; }
            set { taxCode = value; }
        }

        public DateTime Since
        {
            get { return since; }
            set { since = value; }
        }

        public string Notes
        {
            get { return notes; }
            set { notes = value; }
        }

        public Guid ID
        {
            get { return id; }
            set { id = value; }
        }

        public Category Category
        {
            get { return category; }
            set { category = value; }
        }

        public string Country
        {
            get { return country; }
            set { country = value; }
        }

        public Term Term
        {
            get { return term; }
            set { term = value; }
        }

        public int Department
        {
            get { return department; }
            set { department = value; }
        }

        public string CurrencyCode
        {
            get { return currencyCode; }
            set { currencyCode = value; }
        }

        public decimal BalanceDueF
        {
            get { return balanceDueF; }
            set { balanceDueF = value; }
        }

        public decimal YTDPurchasesF
        {
            get { return ytdPurchasesF; }
            set { ytdPurchasesF = value; }
        }

        public decimal OpenOrdersF
        {
            get { return openOrdersF; }
            set { openOrdersF = value; }
        }

        public string CountryCode
        {
            get { return countryCode; }
            set { countryCode = value; }
        }

        public TenderType TenderType
        {
            get { return tenderType; }
            set { tenderType = value; }
        }

        public decimal TradeDiscount
        {
            get { return tradeDiscount; }
            set { tradeDiscount = value; }
        }

        public bool WithHoldingTax
        {
            get { return withHoldingTax; }
            set { withHoldingTax = value; }
        }

        public string WithHoldingTaxCode
        {
            get { return withHoldingTaxCode; }
            set { withHoldingTaxCode = value; }
        }

        /// <summary>
        /// TaxExemptions has no default and stays null until GetDetails creates it after the main
        /// lookup. An empty vendor number returns before that point and leaves it null.
        /// </summary>
        public clTaxExemptions TaxExemptions { get; set; }

        /// <summary>
        /// GetDetails sets none of the workflow flags, WebSite or BuyerName, so a loaded vendor
        /// reports false or empty for them until a caller assigns them.
        /// </summary>
        public bool InvoiceWorkflowNew
        {
            get { return invoiceWorkflowNew; }
            set { invoiceWorkflowNew = value; }
        }

        public bool InvoiceWorkflowDA
        {
            get { return invoiceWorkflowDA; }
            set { invoiceWorkflowDA = value; }
        }

        public bool InvoiceWorkflowSO
        {
            get { return invoiceWorkflowSO; }
            set { invoiceWorkflowSO = value; }
        }
        public string WebSite
        {
            get { return webSite; }
            set { webSite = value; }
        }
        public bool InvWorkflowNew
        {
            get { return invWorkflowNew; }
            set { invWorkflowNew = value; }
        }

        public bool InvWorkflowGRV
        {
            get { return invWorkflowGRV; }
            set { invWorkflowGRV = value; }
        }

        public bool InvWorkflowPO
        {
            get { return invWorkflowPO; }
            set { invWorkflowPO = value; }
        }

        private string buyerName = string.Empty;
        public string BuyerName
        {
            get { return buyerName; }
            set { buyerName = value; }
        }

        /// <summary>
        /// The vendor's own payables and prepayment accounts; empty means the linked accounts.
        /// </summary>
        private string accountGLNumberAP = string.Empty;
        /// <summary>
        /// GetDetails reads neither this nor AccountGLNumberPrePay, so a loaded vendor keeps both
        /// empty.
        /// </summary>
        public string AccountGLNumberAP
        {
            get { return accountGLNumberAP; }
            set { accountGLNumberAP = value; }
        }

        private string accountGLNumberPrePay = string.Empty;
        public string AccountGLNumberPrePay
        {
            get { return accountGLNumberPrePay; }
            set { accountGLNumberPrePay = value; }
        }
        #region Constructors
        public Vendor() { }
        /// <summary>
        /// Only Number is set here. GetDetails uses this constructor, so the returned vendor keeps
        /// the number it was asked for, while the loaded row fills Name and CustName from separate
        /// columns.
        /// </summary>
        public Vendor(string vendorNumber)
        {
            this.number = vendorNumber;
        }
        #endregion
    }
}

namespace NorreLio.Integration.GL
{
    using NorreLio.Integration.AP;

    internal class Vendors
    {
        /// <summary>
        /// Connection and transaction are taken by ref and not reassigned. The lookups called from
        /// here receive the same references, so every query shares one connection and one
        /// transaction.
        /// </summary>
        public static Vendor GetDetails(string vendorNumber, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            // The vendor is built with the requested number, so every return path, including the
            // early one, carries that Number.
            Vendor vendor = new Vendor(vendorNumber);

            // closed is true when this call had to open the connection, and in that case the
            // finally block closes it again. An already open connection is left open for the
            // caller.
            bool closed = true;
            try
            {
                if (connection.State != System.Data.ConnectionState.Open) { connection.Open(); }
                else { closed = false; }
                // An empty vendor number returns right after the connection step. No query runs,
                // and Term, TenderType, Category and TaxExemptions are all still null. The finally
                // block still closes a connection opened here.
                if (vendorNumber.Length == 0) { return vendor; }

                System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand("select * from tblVendors where strVendName = @strVendName", connection);
                if (transaction != null) { command.Transaction = transaction; }
                command.Parameters.AddWithValue("@strVendName", vendorNumber);
                string tenderCode = string.Empty;
                string trmCode = string.Empty;
                string catCode = string.Empty;
                // The three codes are captured while the reader is open and resolved only after it
                // has closed. The nested lookups below therefore run their own commands with no
                // reader from this query still open on the connection.
                using (System.Data.SqlClient.SqlDataReader reader = command.ExecuteReader())
                {
                    vendor.Exists = reader.HasRows;
                    if (vendor.Exists)
                    {
                        reader.Read();

                        // Columns are taken by fixed position from select *: column 0 fills
                        // CustName and column 32 fills Name. Positions not read here, such as 17
                        // and 31, are skipped. Columns guarded by IsDBNull keep their empty or
                        // zero defaults when they are NULL.
                        vendor.CustName = System.Convert.ToString(reader[0]);
                        vendor.Street1 = System.Convert.ToString(reader[1]);
                        vendor.Street2 = System.Convert.ToString(reader[2]);
                        vendor.City = System.Convert.ToString(reader[3]);
                        vendor.Province = System.Convert.ToString(reader[4]);
                        vendor.Postal = System.Convert.ToString(reader[5]);
                        vendor.PhoneNumber = System.Convert.ToString(reader[6]);
                        vendor.CellNumber = System.Convert.ToString(reader[7]);
                        vendor.FaxNumber = System.Convert.ToString(reader[8]);
                        vendor.EmailMain = System.Convert.ToString(reader[9]);
                        vendor.VATNumber = System.Convert.ToString(reader[10]);
                        vendor.CKNumber = System.Convert.ToString(reader[11]);
                        vendor.BalanceDue = System.Convert.ToDecimal(reader[12]);
                        vendor.YTDPurchases = System.Convert.ToDecimal(reader[13]);
                        vendor.OpenOrders = System.Convert.ToDecimal(reader[14]);
                        vendor.DeliveryMethod = (DeliveryMethods)System.Convert.ToInt32(reader[15]);
                        // Column 16 is a flag: true maps to VendorType.INVENTORY and false to
                        // EXPENSE, so this path yields no other type.
                        if (System.Convert.ToBoolean(reader[16])) { vendor.VendorType = VendorType.INVENTORY; }
                        else { vendor.VendorType = VendorType.EXPENSE; }

                        if (!reader.IsDBNull(18)) { vendor.ExpenseAccount = System.Convert.ToString(reader[18]); }
                        vendor.InActive = System.Convert.ToBoolean(reader[19]);
                        vendor.Updated = System.Convert.ToDateTime(reader[20]);
                        vendor.Contact = System.Convert.ToString(reader[21]);
                        vendor.Field01 = System.Convert.ToString(reader[22]);
                        vendor.Field02 = System.Convert.ToString(reader[23]);
                        vendor.Field03 = System.Convert.ToString(reader[24]);
                        vendor.Field04 = System.Convert.ToString(reader[25]);
                        vendor.Field05 = System.Convert.ToString(reader[26]);
                        vendor.Field06 = System.Convert.ToString(reader[27]);

                        if (!reader.IsDBNull(28)) { vendor.TaxCode = System.Convert.ToString(reader[28]); }
                        vendor.Since = System.Convert.ToDateTime(reader[29]);
                        vendor.Notes = System.Convert.ToString(reader[30]);
                        vendor.Name = System.Convert.ToString(reader[32]);
                        vendor.Country = System.Convert.ToString(reader[33]);
                        trmCode = System.Convert.ToString(reader[34]);

                        if (!reader.IsDBNull(35)) { vendor.Department = System.Convert.ToInt32(reader[35]); }

                        vendor.CurrencyCode = System.Convert.ToString(reader[36]);

                        // Field07 to Field12 come from columns 40 to 45; columns 37 to 39 are not
                        // read.
                        vendor.Field07 = System.Convert.ToString(reader[40]);
                        vendor.Field08 = System.Convert.ToString(reader[41]);
                        vendor.Field09 = System.Convert.ToString(reader[42]);
                        vendor.Field10 = System.Convert.ToString(reader[43]);
                        vendor.Field11 = System.Convert.ToString(reader[44]);
                        vendor.Field12 = System.Convert.ToString(reader[45]);
                        if (!reader.IsDBNull(46)) { catCode = System.Convert.ToString(reader[46]); }
                        if (!reader.IsDBNull(47)) { vendor.CountryCode = System.Convert.ToString(reader[47]); }
                        tenderCode = System.Convert.ToString(reader[48]);
                        vendor.TradeDiscount = System.Convert.ToDecimal(reader[49]);
                        // Columns 50 and 51 are read only when Common.Release is Update_2. Under
                        // any other release, WithHoldingTax stays false and WithHoldingTaxCode
                        // stays empty whatever the table holds.
                        if (Common.Release == Release.Update_2)
                        {
                            vendor.WithHoldingTax = System.Convert.ToBoolean(reader[50]);
                            if (!reader.IsDBNull(51)) { vendor.WithHoldingTaxCode = System.Convert.ToString(reader[51]); }
                        }

                        reader.Close();
                    }
                }

                //Load the classes if the vendor exists
                if (vendor.Exists)
                {
                    // Each held code becomes a full object through its own lookup on the shared
                    // connection, with terms looked up under Module.AP. An empty category code
                    // left by a NULL column 46 is still passed to Categories.GetDetails.
                    vendor.TenderType = TenderTypes.GetDetails(tenderCode, ref connection, ref transaction);
                    vendor.Term = Terms.GetDetails(Module.AP, trmCode, ref connection, ref transaction);
                    vendor.Category = Categories.GetDetails(catCode, ref connection, ref transaction);
                }
                else
                {
                    //Set the defaults
                    vendor.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                    // For an unknown vendor, the term comes from the AP module default and the
                    // currency from the home currency, alongside the on-account tender type set
                    // just above. Category stays null in this branch.
                    vendor.Term = Terms.GetDefaultTerm(Module.AP, ref connection, ref transaction);
                    vendor.CurrencyCode = Currencies.GetHomeCurrency(ref connection, ref transaction);
                    if (vendor.TaxCode.Length == 0)
                    {
                        // When the vendor has no tax code, the AP module default is used. An empty
                        // default stops the load with InvalidUserOperationException, which the
                        // catch rethrows after the finally block closes any connection opened
                        // here.
                        string defaultTaxCode = TaxCodes.GetDefaultTaxCode(Module.AP, ref connection, ref transaction);
                        if (defaultTaxCode.Length == 0)
                        {
                            throw new InvalidUserOperationException("Default Tax Code not found. Please set up the default tax code for vendors in Zaltetro Accounting.");
                        }

                        vendor.TaxCode = defaultTaxCode;
                    }
                }

                // Exemptions are read for the vendor number whether or not the main row existed. A
                // vendor returned from this point therefore has a non-null TaxExemptions, which is
                // empty when tblVendorEx has no rows for it.
                command = new System.Data.SqlClient.SqlCommand("select strTaxName from tblVendorEx where strVendName = @strVendName", connection);
                if (transaction != null) { command.Transaction = transaction; }
                command.Parameters.AddWithValue("@strVendName", vendorNumber);
                vendor.TaxExemptions = new clTaxExemptions();
                using (System.Data.SqlClient.SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Each row adds its strTaxName value, in the order the reader returns the
                        // rows.
                        vendor.TaxExemptions.Add(System.Convert.ToString(reader[0]));
                    }
                    if (reader.IsClosed == false) { reader.Close(); }
                }
            }
            catch (System.Exception ex)
            {
                vendor = new Vendor(vendorNumber);
                throw ex;
            }
            finally
            {
                // This closes the connection only when this call opened it and it is not already
                // closed. It also runs after the early return for an empty vendor number.
                if (closed) { if (connection.State != System.Data.ConnectionState.Closed) { connection.Close(); } }
            }

            return vendor;
        }
    }
}

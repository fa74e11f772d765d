/*
 * Loads, searches, saves and checks vendor records in tblVendors through ADO.NET, on a
 * SqlConnection and optional SqlTransaction that callers pass in. GetDetails turns one row into a
 * Vendor by column position. It then resolves the tender type, term and category through further
 * lookups and reads the tax exemptions. GetAllVendors and SearchVendors first gather vendor
 * numbers and then hand each one to GetDetails. Save picks an insert or update statement by
 * action, release and DatabaseVersion, binds the vendor's fields, and then recomputes the stored
 * balance, purchase and open-order totals from other tables. The reading methods open a closed
 * connection and close only one they opened themselves, and Save never opens or closes it.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;

namespace NorreLio.Integration.AP
{
    /// <summary>
    /// All members are static and hold no state of their own. The connection and transaction passed
    /// by reference are the only things shared between calls, so work that must stay in one
    /// transaction needs the same pair given to every method. SQL column names differ from Vendor
    /// property names: strVendName holds Number and strVendDesc holds Name. Read the mapping from
    /// the statements rather than guessing it from the names.
    /// </summary>
    class Vendors
    {
        //----------------------------------------------------------

        public static Vendor GetDetails(string vendorNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Returns a populated vendor when the number exists. Otherwise it returns a new vendor
            // filled with the defaults for tender type, term, category, home currency and tax
            // code. The connection is closed at the end only if this method opened it.
            Vendor vendor = new Vendor(vendorNumber);
            // Starts true so that, if Open below throws, the finally block still runs its check.
            // The state test there then avoids calling Close on a connection that never opened. It
            // becomes false only when the caller handed in a connection that was already Open.
            bool closeConnectionWhenFinished = true;

            try
            {
                // Any state other than Open leads to an Open call here, and this method then owns
                // the connection until the finally block. An Open connection, for example one that
                // carries the caller's transaction, is only borrowed. That is what lets
                // GetAllVendors and SearchVendors call this method repeatedly without the
                // connection being closed under them.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    closeConnectionWhenFinished = false;
                }

                // An empty number returns the bare new Vendor before any query runs, so no
                // defaults are applied and the tax exemption list stays unset. The finally block
                // still closes a connection this method opened.
                if (vendorNumber.Length == 0) { return vendor; }

                // The number is matched with plain equality against strVendName, the same column
                // Save's update statements use in their WHERE clause. The value is bound as a
                // parameter rather than pasted into the SQL text. If several rows shared a number,
                // only the first one read would be used.
                string sqlStr = "select * from tblVendors where strVendName = @strVendName";
                SqlCommand command = new SqlCommand(sqlStr, connection);

                // When the connection has an active local transaction, ADO.NET refuses to run a
                // command that is not enlisted in it. Attaching the caller's transaction also lets
                // this read see rows written but not yet committed in that transaction, such as a
                // vendor just inserted by Save.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                command.Parameters.AddWithValue("@strVendName", vendorNumber);

                // These hold the raw names read from the row until the reader is gone, because
                // turning them into objects needs new commands on the same connection. For a
                // vendor that is not found they stay empty and go unused, since the defaults
                // branch fetches its own values.
                string vendTenderType = string.Empty;
                string vendTerm = string.Empty;
                string vendCategory = string.Empty;

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    // HasRows is checked before Read so that a missing vendor falls through to the
                    // defaults branch below.
                    vendor.Exists = reader.HasRows;

                    if (vendor.Exists)
                    {
                        // Only one row is read. With HasRows true this Read is expected to
                        // succeed, and any further rows with the same number are ignored.
                        reader.Read();

                        // Fields are read by column position, and the positions match the column
                        // order of the insert statements in Save: 0 is strVendName, 17 is
                        // bitExpenseVendor, 31 is uID, and 37 to 39 are the foreign-currency
                        // totals. Those positions are skipped here. If the table's column order
                        // changes, every index below has to move with it.
                        vendor.Street1 = Convert.ToString(reader[1]);
                        // Convert.ToString turns a NULL column (DBNull) into an empty string.
                        // Nullable text columns read this way therefore come back as "" rather
                        // than null, and need no IsDBNull check, unlike the numeric and optional
                        // columns further down.
                        vendor.Street2 = Convert.ToString(reader[2]);
                        vendor.City = Convert.ToString(reader[3]);
                        vendor.Province = Convert.ToString(reader[4]);
                        vendor.Postal = Convert.ToString(reader[5]);
                        vendor.PhoneNumber = Convert.ToString(reader[6]);
                        vendor.CellNumber = Convert.ToString(reader[7]);
                        vendor.FaxNumber = Convert.ToString(reader[8]);
                        vendor.EmailMain = Convert.ToString(reader[9]);
                        vendor.VATNumber = Convert.ToString(reader[10]);
                        vendor.CKNumber = Convert.ToString(reader[11]);
                        // Convert.ToDecimal throws InvalidCastException on DBNull, so a NULL
                        // balance, purchases or open-orders value makes the whole load fail. Save
                        // rewrites all three, and their foreign-currency partners, through
                        // ISNULL(..., 0) recalculations after every insert or update.
                        vendor.BalanceDue = Convert.ToDecimal(reader[12]);             // Balance Due
                        vendor.YTDPurchases = Convert.ToDecimal(reader[13]);               // Total Purchases
                        vendor.OpenOrders = Convert.ToDecimal(reader[14]);              
                        // The stored integer is cast straight to the enum with no range check. A
                        // number with no matching DeliveryMethods member is therefore kept as that
                        // raw value instead of being rejected.
                        vendor.DeliveryMethod = (DeliveryMethods)Convert.ToInt32(reader[15]);
                        // The vendor type comes only from bitInventoryVendor (column 16). Save
                        // writes bitExpenseVendor as the exact opposite, so the two flags are
                        // always written as a pair.
                        if (Convert.ToBoolean(reader[16]))
                        {
                            vendor.VendorType = VendorType.INVENTORY;
                        }
                        else
                        {
                            vendor.VendorType = VendorType.EXPENSE;
                        }
                        // The expense account is read only when the column is not NULL. Save
                        // stores NULL for every non-expense vendor, so for an inventory vendor the
                        // property keeps whatever the new Vendor started with.
                        if (!reader.IsDBNull(18))
                        {
                            vendor.ExpenseAccount = Convert.ToString(reader[18]);
                        }

                        // Convert.ToBoolean and Convert.ToDateTime also throw on DBNull.
                        // bitInactive, dteLastUpdated and dteSince must therefore hold values for
                        // the row to load at all.
                        vendor.InActive = Convert.ToBoolean(reader[19]);
                        vendor.Updated = Convert.ToDateTime(reader[20]);
                        vendor.Contact = Convert.ToString(reader[21]);
                        vendor.Field01 = Convert.ToString(reader[22]);
                        vendor.Field02 = Convert.ToString(reader[23]);
                        vendor.Field03 = Convert.ToString(reader[24]);
                        vendor.Field04 = Convert.ToString(reader[25]);
                        vendor.Field05 = Convert.ToString(reader[26]);
                        vendor.Field06 = Convert.ToString(reader[27]);
                        // The IsDBNull guard means a NULL tax code leaves TaxCode at its
                        // constructed value, instead of overwriting it with the empty string that
                        // Convert.ToString would produce.
                        if (!reader.IsDBNull(28))
                        {
                            vendor.TaxCode = Convert.ToString(reader[28]);
                        }
                        vendor.Since = Convert.ToDateTime(reader[29]);
                        vendor.Notes = Convert.ToString(reader[30]);
                        // Column 32, strVendDesc, becomes the display name. Column 31, uID, is
                        // never read, so ID is not loaded here even though Save writes it from the
                        // object when a vendor is added.
                        vendor.Name = Convert.ToString(reader[32]);
                        vendor.Country = Convert.ToString(reader[33]);
                        // The term is kept as a bare name for now. Terms.GetDetails turns it into
                        // a Term object, with Module.AP, after the reader is closed.
                        vendTerm = Convert.ToString(reader[34]);
                        if (!reader.IsDBNull(35))
                        {
                            // Convert.ToInt32 would throw on DBNull, which is why this column,
                            // unlike the text columns, needs the guard.
                            vendor.Department = Convert.ToInt32(reader[35]);
                        }
                        // After this read, columns 37 to 39 (the foreign-currency balance,
                        // purchases and open orders) are passed over. BalanceDueF, YTDPurchasesF
                        // and OpenOrdersF are therefore not loaded. Save still binds those
                        // properties, but its follow-up recalculation replaces the values in the
                        // table.
                        vendor.CurrencyCode = Convert.ToString(reader[36]);
                        vendor.Field07 = Convert.ToString(reader[40]);
                        vendor.Field08 = Convert.ToString(reader[41]);
                        vendor.Field09 = Convert.ToString(reader[42]);
                        vendor.Field10 = Convert.ToString(reader[43]);
                        vendor.Field11 = Convert.ToString(reader[44]);
                        vendor.Field12 = Convert.ToString(reader[45]);
                        if (!reader.IsDBNull(46))
                        {
                            // A NULL category leaves vendCategory empty, so Categories.GetDetails
                            // receives an empty string for this existing vendor.
                            vendCategory = Convert.ToString(reader[46]);
                        }
                        if (!reader.IsDBNull(47))
                        {
                            vendor.CountryCode = Convert.ToString(reader[47]);
                        }
                        // This read has no guard. A NULL tender type becomes an empty string
                        // through Convert.ToString and is passed to TenderTypes.GetDetails as
                        // such.
                        vendTenderType = Convert.ToString(reader[48]);
                        // decTradeDiscPerc must also be non-NULL for the load to succeed, because
                        // Convert.ToDecimal throws on DBNull.
                        vendor.TradeDiscount = Convert.ToDecimal(reader[49]);

                        // The withholding columns exist only in the Update_2 schema.
                        if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1119)
                        {
                            // Column 50 is bitWithholdTax and column 51 is strWithholdTaxCode, the
                            // positions at which the insert statements for DatabaseVersion 1119
                            // and later append them after the trade discount. Any other release,
                            // Debug included, skips both reads, so WithHoldingTax and its code
                            // keep their constructed values.
                            vendor.WithHoldingTax = Convert.ToBoolean(reader[50]);

                            if (!reader.IsDBNull(51))
                            {
                                vendor.WithHoldingTaxCode = Convert.ToString(reader[51]);
                            }

                            if (Common.DatabaseVersion >= 1319)
                            {
                                // BuyerName is set rather than read. Column 56, which the inserts
                                // for 1319 and later fill from @strBuyerName, is never read back.
                                vendor.BuyerName = string.Empty;
                            }
                        }

                        // Columns 52 to 54 exist only in the Update_2 schema from version 1122.
                        if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1122)
                        {
                            // The three flags are read in the order the inserts for 1122 and later
                            // write them: new, then GRV, then PO.
                            vendor.InvoiceWorkflowNew = Convert.ToBoolean(reader[52]);
                            vendor.InvWorkflowGRV = Convert.ToBoolean(reader[53]);
                            vendor.InvWorkflowPO = Convert.ToBoolean(reader[54]);

                            // The website is read from DatabaseVersion 1162 and the GL numbers
                            // from 1356, the same thresholds Save uses when it appends @strWebsite
                            // and then @intGLNumberAP and @intGLNumberPrePay. Because these checks
                            // sit inside the 1122 block, they also require Update_2.
                            if (Common.DatabaseVersion >= 1162 && !reader.IsDBNull(55))
                            {
                                vendor.WebSite = Convert.ToString(reader[55]);
                            }

                            if (Common.DatabaseVersion >= 1356)
                            {
                                if (!reader.IsDBNull(57))
                                {
                                    // Columns 57 and 58 are the AP and prepayment GL numbers.
                                    // Column 59, which Save fills on insert from the encrypted
                                    // vendor number, is never read back.
                                    vendor.AccountGLNumberAP = Convert.ToString(reader[57]);
                                }
                                if (!reader.IsDBNull(58))
                                {
                                    vendor.AccountGLNumberPrePay = Convert.ToString(reader[58]);
                                }
                            }
                        }

                        reader.Close();
                    }
                }

                // The lookups run after the first reader is disposed, because they issue their own
                // commands on the same connection.
                if (vendor.Exists)
                {
                    // For an existing vendor, each lookup receives the stored name, which is empty
                    // when its column was NULL. The connection is still open at this point and, if
                    // this method opened it, stays open until the finally block.
                    vendor.TenderType = TenderTypes.GetDetails(vendTenderType, ref connection, ref transaction);
                    vendor.Term = Terms.GetDetails(Module.AP, vendTerm, ref connection, ref transaction);
                    vendor.Category = Categories.GetDetails(vendCategory, ref connection, ref transaction);
                }
                else
                {
                    // A vendor not yet in the table is seeded with the on-account tender type, the
                    // default AP term and the first active category. Each value is fetched on the
                    // same connection and transaction as the select above.
                    vendor.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                    vendor.Term = Terms.GetDefaultTerm(Module.AP, ref connection, ref transaction);
                    vendor.Category = Categories.GetFirstActiveCategory(ref connection, ref transaction);
                    // The currency is set only for new vendors. An existing vendor keeps its
                    // stored strCurrency, which is empty if that column was NULL.
                    vendor.CurrencyCode = Currencies.GetHomeCurrency(ref connection, ref transaction);

                    // A new vendor must end up with a tax code. Without a default set up, loading
                    // a new vendor throws.
                    if (vendor.TaxCode.Length == 0)
                    {
                        // Only an empty string returned here triggers the exception below.
                        // Otherwise the returned code replaces the empty TaxCode.
                        string defaultTaxCode = TaxCodes.GetDefaultTaxCode(Module.AP, ref connection, ref transaction);
                        if (defaultTaxCode.Length == 0)
                        {
                            // The exception is thrown inside the try, so it passes through the
                            // catch, which rethrows it, and then through the finally, which closes
                            // a connection opened here. The caller gets no Vendor back.
                            throw new Classes.InvalidUserOperationException("Default Tax Code not found. Please set up the default tax code for vendors in Zaltetro Accounting.");
                        }

                        vendor.TaxCode = defaultTaxCode;
                    }
                }

                //------------------------------------------------------------------------
                //  Get the Tax Exemptions list
                //------------------------------------------------------------------------
                #region Get the Tax Exemptions list

                sqlStr = "select strTaxName from tblVendorEx where strVendName = @strVendName";
                // A second command is built because the first reader has already been disposed.
                // The same vendor number is bound to it again.
                SqlCommand cmdGetExemptions = new SqlCommand(sqlStr, connection);

                if (transaction != null)
                {
                    cmdGetExemptions.Transaction = transaction;
                }

                cmdGetExemptions.Parameters.AddWithValue("@strVendName", vendorNumber);

                // The exemption list is read for new vendors too. For a number that is not yet in
                // the table it simply comes back empty.
                vendor.TaxExemptions = new Classes.clTaxExemptions();
                // Each row adds one tax name in the order the server returns the rows. The query
                // has no ORDER BY, so that order is not fixed, and a name stored twice is added
                // twice.
                using (SqlDataReader reader2 = cmdGetExemptions.ExecuteReader())
                {
                    while (reader2.Read())
                    {
                        vendor.TaxExemptions.Add(Convert.ToString(reader2[0]));
                    }

                    if (reader2.IsClosed)
                    {
                        reader2.Close();
                    }
                }

                #endregion
                //------------------------------------------------------------------------
            }
            catch (Exception ex)
            {
                vendor = new Vendor(vendorNumber);          // Init blank record
                // The exception reaches the caller only after the finally block has run, and
                // nothing from the partly loaded vendor is returned.
                throw ex;
            }
            finally
            {
                // The connection is closed only if it was opened here. A connection the caller
                // opened, possibly with a transaction on it, is left open.
                if (closeConnectionWhenFinished && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            // Existing and new vendors both leave through this return. Once the select has run,
            // Exists is true only when it found a row, which is how a caller tells the two apart.
            return vendor;
        }

        //----------------------------------------------------------

        public static List<Vendor> GetAllVendors(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Returns every vendor in tblVendors, each fully loaded through GetDetails. This means
            // one query for the list and then the detail queries for each vendor.
            List<Vendor> vendors = new List<Vendor>();
            bool closeConnectionWhenFinished = true;

            try
            {
                // If the connection was closed, it is opened once here and stays open across every
                // GetDetails call below. Each of those calls sees it Open, treats it as borrowed
                // and leaves it open, so the whole list costs a single open and close.
                if (connection.State != ConnectionState.Open)
                {
                    closeConnectionWhenFinished = true;
                    connection.Open();
                }
                else
                {
                    closeConnectionWhenFinished = false;
                }

                // With no WHERE clause every row is listed, inactive vendors included. With no
                // ORDER BY the rows come back in whatever order the server chooses.
                string sqlStr = "select strVendName from tblVendors";
                SqlCommand command = new SqlCommand(sqlStr, connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // The names are collected and the reader is closed before any details are loaded.
                // GetDetails runs its own readers on this same connection, and without this step
                // two readers would be open at once.
                List<string> vendNos = new List<string>();
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Names are kept exactly as read. Unlike SearchVendors, no filter for
                        // empty names is applied here, so an empty one would reach GetDetails,
                        // which returns a bare Vendor for it.
                        vendNos.Add(Convert.ToString(reader[0]));                        
                    }
                    reader.Close();
                }

                Vendor tmpVendor = null;
                foreach (string vendNo in vendNos)
                {
                    // Each call runs its own vendor select, its lookups and an exemptions select,
                    // so the number of round trips grows with every vendor. A failure on any
                    // single vendor aborts the whole list through the catch below.
                    tmpVendor = Vendors.GetDetails(vendNo, ref connection, ref transaction);
                    vendors.Add(tmpVendor);
                }                
            }
            catch (Exception ex)
            {
                vendors = new List<Vendor>();
                // The exception propagates only after the finally block has closed any connection
                // opened here, and the caller gets no partial list.
                throw ex;
            }
            finally
            {
                if (closeConnectionWhenFinished && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            return vendors;
        }

        //----------------------------------------------------------

        public static List<Vendor> SearchVendors(List<Vendor> vendorList, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Each vendor in vendorList is a separate search pattern, and the result is the union
            // of their matches. An empty vendorList returns an empty list.
            List<Vendor> vendors = new List<Vendor>();
            bool closeConnectionWhenFinished = true;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    closeConnectionWhenFinished = true;
                    connection.Open();
                }
                else
                {
                    closeConnectionWhenFinished = false;
                }

                // Matching numbers from all the patterns are collected first and the details
                // loaded afterwards. The list keeps the first-found order and holds no duplicates.
                List<string> vendNos = new List<string>();

                //  ALL WHERE CLAUSE PARAMETERS MUST END IN NULL !!!! OTHERWISE IT WILL NOT HAVE ALL NEEDED PARAMS TO SEARCH AGAINST !!!
                const string sqlStr = "select strVendName from tblVendors where ((strVendName = @strVendName) or (@strVendName is null)) and " +
                                                                                 "((strVendDesc = @strVendDesc) or (@strVendDesc is null)) and " +
                                                                                 "((strStreet1 = @strStreet1) or (@strStreet1 is null)) and " +
                                                                                 "((strStreet2 = @strStreet2) or (@strStreet2 is null)) and " +
                                                                                 "((strCity = @strCity) or (@strCity is null)) and " +
                                                                                 "((strProvince = @strProvince) or (@strProvince is null)) and " +
                                                                                 "((strPostal = @strPostal) or (@strPostal is null)) and " +
                                                                                 "((strPhone = @strPhone) or (@strPhone is null)) and " +
                                                                                 "((strCellPhone = @strCellPhone) or (@strCellPhone is null)) and " +
                                                                                 "((strFax = @strFax) or (@strFax is null)) and " +
                                                                                 "((strEmail = @strEmail) or (@strEmail is null)) and " +
                                                                                 "((strVAT = @strVAT) or (@strVAT is null)) and " +
                                                                                 "((strCK = @strCK) or (@strCK is null)) and " +
                                                                                 "((strContact = @strContact) or (@strContact is null)) and " +
                                                                                 "((strTerm = @strTerm) or (@strTerm is null)) and " +
                                                                                 "((strCurrency = @strCurrency) or (@strCurrency is null)) and " +
                                                                                 "((strVendCategory = @strCustCategory) or (@strCustCategory is null)) and " +
                                                                                 "((strCountryCode = @strCountryCode) or (@strCountryCode is null)) and " +
                                                                                 "((strField1 = @strField1) or (@strField1 is null)) and " +
                                                                                 "((strField2 = @strField2) or (@strField2 is null)) and " +
                                                                                 "((strField3 = @strField3) or (@strField3 is null)) and " +
                                                                                 "((strField4 = @strField4) or (@strField4 is null)) and " +
                                                                                 "((strField5 = @strField5) or (@strField5 is null)) and " +
                                                                                 "((strField6 = @strField6) or (@strField6 is null)) and " +
                                                                                 "((strField7 = @strField7) or (@strField7 is null)) and " +
                                                                                 "((strField8 = @strField8) or (@strField8 is null)) and " +
                                                                                 "((strField9 = @strField9) or (@strField9 is null)) and " +
                                                                                 "((strField10 = @strField10) or (@strField10 is null)) and " +
                                                                                 "((strField11 = @strField11) or (@strField11 is null)) and " +
                                                                                 "((strField12 = @strField12) or (@strField12 is null))";

                // Each "(column = @p) or (@p is null)" pair makes one criterion optional. A NULL
                // parameter makes the pair true for every row, while a value demands exact
                // equality, not a LIKE match, and a row with NULL in that column never matches it.
                // For example, a pattern with only City set binds every other parameter to NULL
                // and returns all vendors in that city. A pattern with every field empty returns
                // every vendor whose number is non-empty.
                SqlCommand command = new SqlCommand(sqlStr, connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // One query runs per pattern on the reused command. An empty vendorList skips the
                // loop, leaves the names list empty and so loads no details.
                foreach (Vendor vendor in vendorList)
                {
                    // Parameters are cleared for each pattern because the same command object is
                    // reused.
                    command.Parameters.Clear();

                    // An empty property becomes DBNull, which switches its criterion off, and a
                    // non-empty one must match exactly. Every property read here must be non-null
                    // because Length is taken without a check. No field can be searched for a
                    // literally empty stored value.
                    if (vendor.Number.Length == 0) { command.Parameters.AddWithValue("@strVendName", DBNull.Value); } else { command.Parameters.AddWithValue("@strVendName", vendor.Number); }
                    if (vendor.Name.Length == 0) { command.Parameters.AddWithValue("@strVendDesc", DBNull.Value); } else { command.Parameters.AddWithValue("@strVendDesc", vendor.Name); }
                    if (vendor.Street1.Length == 0) { command.Parameters.AddWithValue("@strStreet1", DBNull.Value); } else { command.Parameters.AddWithValue("@strStreet1", vendor.Street1); }
                    if (vendor.Street2.Length == 0) { command.Parameters.AddWithValue("@strStreet2", DBNull.Value); } else { command.Parameters.AddWithValue("@strStreet2", vendor.Street2); }
                    if (vendor.City.Length == 0) { command.Parameters.AddWithValue("@strCity", DBNull.Value); } else { command.Parameters.AddWithValue("@strCity", vendor.City); }
                    if (vendor.Province.Length == 0) { command.Parameters.AddWithValue("@strProvince", DBNull.Value); } else { command.Parameters.AddWithValue("@strProvince", vendor.Province); }
                    if (vendor.Postal.Length == 0) { command.Parameters.AddWithValue("@strPostal", DBNull.Value); } else { command.Parameters.AddWithValue("@strPostal", vendor.Postal); }
                    if (vendor.PhoneNumber.Length == 0) { command.Parameters.AddWithValue("@strPhone", DBNull.Value); } else { command.Parameters.AddWithValue("@strPhone", vendor.PhoneNumber); }
                    if (vendor.CellNumber.Length == 0) { command.Parameters.AddWithValue("@strCellPhone", DBNull.Value); } else { command.Parameters.AddWithValue("@strCellPhone", vendor.CellNumber); }
                    if (vendor.FaxNumber.Length == 0) { command.Parameters.AddWithValue("@strFax", DBNull.Value); } else { command.Parameters.AddWithValue("@strFax", vendor.FaxNumber); }
                    if (vendor.EmailMain.Length == 0) { command.Parameters.AddWithValue("@strEmail", DBNull.Value); } else { command.Parameters.AddWithValue("@strEmail", vendor.EmailMain); }
                    if (vendor.VATNumber.Length == 0) { command.Parameters.AddWithValue("@strVAT", DBNull.Value); } else { command.Parameters.AddWithValue("@strVAT", vendor.VATNumber); }
                    if (vendor.CKNumber.Length == 0) { command.Parameters.AddWithValue("@strCK", DBNull.Value); } else { command.Parameters.AddWithValue("@strCK", vendor.CKNumber); }
                    if (vendor.Contact.Length == 0) { command.Parameters.AddWithValue("@strContact", DBNull.Value); } else { command.Parameters.AddWithValue("@strContact", vendor.Contact); }
                    // Term and Category must be non-null on every pattern, because their Name is
                    // read directly.
                    if (vendor.Term.Name.Length == 0) { command.Parameters.AddWithValue("@strTerm", DBNull.Value); } else { command.Parameters.AddWithValue("@strTerm", vendor.Term.Name); }
                    if (vendor.CurrencyCode.Length == 0) { command.Parameters.AddWithValue("@strCurrency", DBNull.Value); } else { command.Parameters.AddWithValue("@strCurrency", vendor.CurrencyCode); }
                    // The @strCustCategory parameter is compared against strVendCategory.
                    if (vendor.Category.Name.Length == 0) { command.Parameters.AddWithValue("@strCustCategory", DBNull.Value); } else { command.Parameters.AddWithValue("@strCustCategory", vendor.Category.Name); }
                    if (vendor.CountryCode.Length == 0) { command.Parameters.AddWithValue("@strCountryCode", DBNull.Value); } else { command.Parameters.AddWithValue("@strCountryCode", vendor.CountryCode); }
                    // The twelve custom fields map Field01 to Field12 onto strField1 to
                    // strField12, the same pairing GetDetails and Save use.
                    if (vendor.Field01.Length == 0) { command.Parameters.AddWithValue("@strField1", DBNull.Value); } else { command.Parameters.AddWithValue("@strField1", vendor.Field01); }
                    if (vendor.Field02.Length == 0) { command.Parameters.AddWithValue("@strField2", DBNull.Value); } else { command.Parameters.AddWithValue("@strField2", vendor.Field02); }
                    if (vendor.Field03.Length == 0) { command.Parameters.AddWithValue("@strField3", DBNull.Value); } else { command.Parameters.AddWithValue("@strField3", vendor.Field03); }
                    if (vendor.Field04.Length == 0) { command.Parameters.AddWithValue("@strField4", DBNull.Value); } else { command.Parameters.AddWithValue("@strField4", vendor.Field04); }
                    if (vendor.Field05.Length == 0) { command.Parameters.AddWithValue("@strField5", DBNull.Value); } else { command.Parameters.AddWithValue("@strField5", vendor.Field05); }
                    if (vendor.Field06.Length == 0) { command.Parameters.AddWithValue("@strField6", DBNull.Value); } else { command.Parameters.AddWithValue("@strField6", vendor.Field06); }
                    if (vendor.Field07.Length == 0) { command.Parameters.AddWithValue("@strField7", DBNull.Value); } else { command.Parameters.AddWithValue("@strField7", vendor.Field07); }
                    if (vendor.Field08.Length == 0) { command.Parameters.AddWithValue("@strField8", DBNull.Value); } else { command.Parameters.AddWithValue("@strField8", vendor.Field08); }
                    if (vendor.Field09.Length == 0) { command.Parameters.AddWithValue("@strField9", DBNull.Value); } else { command.Parameters.AddWithValue("@strField9", vendor.Field09); }
                    if (vendor.Field10.Length == 0) { command.Parameters.AddWithValue("@strField10", DBNull.Value); } else { command.Parameters.AddWithValue("@strField10", vendor.Field10); }
                    if (vendor.Field11.Length == 0) { command.Parameters.AddWithValue("@strField11", DBNull.Value); } else { command.Parameters.AddWithValue("@strField11", vendor.Field11); }
                    if (vendor.Field12.Length == 0) { command.Parameters.AddWithValue("@strField12", DBNull.Value); } else { command.Parameters.AddWithValue("@strField12", vendor.Field12); }

                    // The reader is opened and disposed within each pass. No reader is therefore
                    // left open when the next pattern runs or when the detail loading starts.
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string vendNo = Convert.ToString(reader[0]);
                            // Names are kept in first-found order with duplicates dropped, so a
                            // vendor matched by several patterns is loaded once.
                            if ((vendNo.Length > 0) && (vendNos.Contains(vendNo) == false))
                            {
                                vendNos.Add(vendNo);
                            }
                        }
                        reader.Close();
                    }
                }

                Vendor tmpVendor = null;
                // Details are loaded once per distinct number, in the order each number was first
                // found. The connection is still open here, so every GetDetails call borrows it,
                // and this method closes it at the end only if it opened it.
                foreach (string vendNo in vendNos)
                {
                    tmpVendor = Vendors.GetDetails(vendNo, ref connection, ref transaction);
                    vendors.Add(tmpVendor);
                }                
            }
            catch (Exception ex)
            {
                vendors = new List<Vendor>();
                throw ex;
            }
            finally
            {
                if (closeConnectionWhenFinished && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            return vendors;
        }

        //----------------------------------------------------------

        public static bool Save(Action action, Vendor vendor, ref SqlConnection connection, ref SqlTransaction transaction, out Vendor newVendor)
        {
            // Save never opens the connection, so it must already be open: ExecuteNonQuery on a
            // closed SqlConnection throws InvalidOperationException. An action other than Add or
            // Update leaves CommandText unset, and that execution fails too.
            bool result = false;

            try
            {
                // One command carries the chosen insert or update. The two total recalculations
                // later use their own commands on the same connection and transaction, so when a
                // transaction is given, all three writes commit or roll back together.
                SqlCommand command = new SqlCommand();
                command.Connection = connection;
                // This is assigned even when null. A null transaction means each statement runs
                // and commits on its own, so the main write could persist even if a later
                // recalculation fails.
                command.Transaction = transaction;

                // The version ranges below do not overlap, so exactly one statement applies for
                // Update_2. If Release is neither Debug nor Update_2, no CommandText is set and
                // the command fails when it is executed.
                if (action == Action.Add)
                {
                    // The Debug insert has no DatabaseVersion check. It supplies 50 values,
                    // columns 0 through 49 ending with decTradeDiscPerc, so it fits only a table
                    // with exactly that layout.
                    if (Common.Release == Release.Debug)
                    {
                        // A positional insert with no column list. The order of the values must
                        // match the physical column order of tblVendors exactly, or data lands in
                        // the wrong columns.
                        command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                             "@strStreet1, " +
                                                                             "@strStreet2, " +
                                                                             "@strCity, " +
                                                                             "@strProvince, " +
                                                                             "@strPostal, " +
                                                                             "@strPhone, " +
                                                                             "@strCellPhone, " +
                                                                             "@strFax, " +
                                                                             "@strEmail, " +
                                                                             "@strVAT, " +
                                                                             "@strCK, " +
                                                                             "@decBalDue, " +
                                                                             "@decYTDPurch, " +
                                                                             "@decOpenOrders, " +
                                                                             "@intDelMethod, " +
                                                                             "@bitInventoryVendor, " +
                                                                             "@bitExpenseVendor, " +
                                                                             "@intExpAcct, " +
                                                                             "@bitInactive, " +
                                                                             "@dteLastUpdated, " +
                                                                             "@strContact, " +
                                                                             "@strField1, " +
                                                                             "@strField2, " +
                                                                             "@strField3, " +
                                                                             "@strField4, " +
                                                                             "@strField5, " +
                                                                             "@strField6, " +
                                                                             "@strTaxCode, " +
                                                                             "@dteSince, " +
                                                                             "@strNotes, " +
                                                                             "@uID, " +
                                                                             "@strVendDesc, " +
                                                                             "@strCountry, " +
                                                                             "@strTerm, " +
                                                                             "@intDept, " +
                                                                             "@strCurrency, " +
                                                                             "@decBalDueF, " +
                                                                             "@decYTDPurchF, " +
                                                                             "@decOpenOrdersF, " +
                                                                             "@strField7, " +
                                                                             "@strField8, " +
                                                                             "@strField9, " +
                                                                             "@strField10, " +
                                                                             "@strField11, " +
                                                                             "@strField12, " +
                                                                             "@strVendCategory, " +
                                                                             "@strCountryCode, " +
                                                                             "@strTenderType, " +
                                                                             "@decTradeDiscPerc)";
                    }
                    else if (Common.Release == Release.Update_2)
                    {
                        // Each newer schema adds columns to the end of the table, so each range's
                        // statement is the previous one with extra values appended.
                        if (Common.DatabaseVersion < 1119)
                        {
                            // Below 1119 the statement matches the Debug one: 50 values, from
                            // strVendName through decTradeDiscPerc.
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc)";
                        }

                        // Each range's lower bound is inclusive and its upper bound exclusive. For
                        // example, version 1121 lands here, while 1122 fails this test and enters
                        // the next block. This range appends bitWithholdTax and
                        // strWithholdTaxCode, giving 52 values.
                        if (Common.DatabaseVersion >= 1119 && Common.DatabaseVersion < 1122)
                        {
                            // 2011-12-14 - update for release 12.19
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode)";
                        }

                        // From 1122 the three workflow flags follow the withholding pair, giving
                        // 55 values. Their parameters are bound only when DatabaseVersion is 1122
                        // or more, which matches this range's start.
                        if (Common.DatabaseVersion >= 1122 && Common.DatabaseVersion < 1162)
                        {
                            // 2011-12-14 - update for release 12.22
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode," +
                                                                                 "@bitInvWorkflowNew," +
                                                                                 "@bitInvWorkflowGRV," +
                                                                                 "@bitInvWorkflowPO)";
                        }

                        // 2012-04-18 - update for release 12.62
                        if (Common.DatabaseVersion >= 1162 && Common.DatabaseVersion < 1319)
                        {
                            // This range gives 56 values, with @strWebsite appended as column 55.
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode," +
                                                                                 "@bitInvWorkflowNew," +
                                                                                 "@bitInvWorkflowGRV," +
                                                                                 "@bitInvWorkflowPO," +
                                                                                 "@strWebsite)";
                        }

                        //2014-08-01 - update for release v13.19
                        if (Common.DatabaseVersion >= 1319 && Common.DatabaseVersion < 1356)
                        {
                            // This range gives 57 values, with @strBuyerName appended as column
                            // 56.
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode," +
                                                                                 "@bitInvWorkflowNew," +
                                                                                 "@bitInvWorkflowGRV," +
                                                                                 "@bitInvWorkflowPO," +
                                                                                 "@strWebsite, " +
                                                                                 "@strBuyerName)";
                        }

                        //2014-08-06 - update for release v13.56
                        if (Common.DatabaseVersion >= 1356 && Common.DatabaseVersion < 1378)
                        {
                            // This range gives 59 values, with the AP and prepayment GL numbers
                            // added as columns 57 and 58.
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode," +
                                                                                 "@bitInvWorkflowNew," +
                                                                                 "@bitInvWorkflowGRV," +
                                                                                 "@bitInvWorkflowPO," +
                                                                                 "@strWebsite, " +
                                                                                 "@strBuyerName, " +
                                                                                 "@intGLNumberAP, " +
                                                                                 "@intGLNumberPrePay)";
                        }

                        //2014-08-25 - update for release v13.78
                        if (Common.DatabaseVersion >= 1378)
                        {
                            // This range gives 60 values, with the encrypted document password as
                            // column 59. It is the only open-ended insert range, so every
                            // DatabaseVersion from 1378 up uses it.
                            command.CommandText = "insert into tblVendors values (@strVendName, " +
                                                                                 "@strStreet1, " +
                                                                                 "@strStreet2, " +
                                                                                 "@strCity, " +
                                                                                 "@strProvince, " +
                                                                                 "@strPostal, " +
                                                                                 "@strPhone, " +
                                                                                 "@strCellPhone, " +
                                                                                 "@strFax, " +
                                                                                 "@strEmail, " +
                                                                                 "@strVAT, " +
                                                                                 "@strCK, " +
                                                                                 "@decBalDue, " +
                                                                                 "@decYTDPurch, " +
                                                                                 "@decOpenOrders, " +
                                                                                 "@intDelMethod, " +
                                                                                 "@bitInventoryVendor, " +
                                                                                 "@bitExpenseVendor, " +
                                                                                 "@intExpAcct, " +
                                                                                 "@bitInactive, " +
                                                                                 "@dteLastUpdated, " +
                                                                                 "@strContact, " +
                                                                                 "@strField1, " +
                                                                                 "@strField2, " +
                                                                                 "@strField3, " +
                                                                                 "@strField4, " +
                                                                                 "@strField5, " +
                                                                                 "@strField6, " +
                                                                                 "@strTaxCode, " +
                                                                                 "@dteSince, " +
                                                                                 "@strNotes, " +
                                                                                 "@uID, " +
                                                                                 "@strVendDesc, " +
                                                                                 "@strCountry, " +
                                                                                 "@strTerm, " +
                                                                                 "@intDept, " +
                                                                                 "@strCurrency, " +
                                                                                 "@decBalDueF, " +
                                                                                 "@decYTDPurchF, " +
                                                                                 "@decOpenOrdersF, " +
                                                                                 "@strField7, " +
                                                                                 "@strField8, " +
                                                                                 "@strField9, " +
                                                                                 "@strField10, " +
                                                                                 "@strField11, " +
                                                                                 "@strField12, " +
                                                                                 "@strVendCategory, " +
                                                                                 "@strCountryCode, " +
                                                                                 "@strTenderType, " +
                                                                                 "@decTradeDiscPerc, " +
                                                                                 "@bitWithholdTax, " +
                                                                                 "@strWithholdTaxCode," +
                                                                                 "@bitInvWorkflowNew," +
                                                                                 "@bitInvWorkflowGRV," +
                                                                                 "@bitInvWorkflowPO," +
                                                                                 "@strWebsite, " +
                                                                                 "@strBuyerName, " +
                                                                                 "@intGLNumberAP, " +
                                                                                 "@intGLNumberPrePay, " +
                                                                                 "@strDocPassword)";
                        }                      
                    }

                }
                else if (action == Action.Update)
                {
                    // No update sets strVendName, which appears only in the WHERE clause, or uID,
                    // so Save cannot change a vendor's number or ID. The Debug statement sets the
                    // same 48 columns as the Update_2 one below 1119.
                    if (Common.Release == Release.Debug)
                    {
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc where strVendName = @strVendName";
                    }
                    else if (Common.Release == Release.Update_2 && Common.DatabaseVersion < 1119)
                    {
                        // This handles Update_2 below 1119. An Update_2 version of 1119 or more
                        // leaves this else-if unmatched and falls to the independent ifs that
                        // follow, exactly one of which then applies.
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc where strVendName = @strVendName";
                    }

                    // From here on, the branches apply only to Update_2 and test DatabaseVersion.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1119 && Common.DatabaseVersion < 1122)
                    {
                        // This range adds the withholding pair, so 50 columns are set.
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc, " +
                                                                    "bitWithholdTax = @bitWithholdTax, " +
                                                                    "strWithholdTaxCode = @strWithholdTaxCode where strVendName = @strVendName";
                    }

                    // This range adds the three workflow flags, so 53 columns are set.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1122 && Common.DatabaseVersion < 1162)
                    {
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc, " +
                                                                    "bitWithholdTax = @bitWithholdTax, " +
                                                                    "strWithholdTaxCode = @strWithholdTaxCode, " +
                                                                    "bitInvWorkflowNew = @bitInvWorkflowNew, " +
                                                                    "bitInvWorkflowGRV = @bitInvWorkflowGRV," +
                                                                    "bitInvWorkflowPO = @bitInvWorkflowPO where strVendName = @strVendName";
                    }

                    // This range adds strWebsite, so 54 columns are set.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1162 && Common.DatabaseVersion < 1319)
                    {
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc, " +
                                                                    "bitWithholdTax = @bitWithholdTax, " +
                                                                    "strWithholdTaxCode = @strWithholdTaxCode," +
                                                                    "bitInvWorkflowNew = @bitInvWorkflowNew, " +
                                                                    "bitInvWorkflowGRV = @bitInvWorkflowGRV," +
                                                                    "bitInvWorkflowPO = @bitInvWorkflowPO," +
                                                                    "strWebsite = @strWebsite " +
                                                                    "where strVendName = @strVendName";
                    }

                    // This range adds strBuyerName, so 55 columns are set.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1319 && Common.DatabaseVersion < 1356)
                    {
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc, " +
                                                                    "bitWithholdTax = @bitWithholdTax, " +
                                                                    "strWithholdTaxCode = @strWithholdTaxCode," +
                                                                    "bitInvWorkflowNew = @bitInvWorkflowNew, " +
                                                                    "bitInvWorkflowGRV = @bitInvWorkflowGRV," +
                                                                    "bitInvWorkflowPO = @bitInvWorkflowPO," +
                                                                    "strWebsite = @strWebsite, " +
                                                                    "strBuyerName = @strBuyerName " +
                                                                    "where strVendName = @strVendName";
                    }

                    // This range adds the two GL numbers, so 57 columns are set. It is open-ended
                    // from 1356, whereas the inserts split again at 1378, because only an insert
                    // writes strDocPassword.
                    if (Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1356)
                    {
                        command.CommandText = "update tblVendors set strStreet1 = @strStreet1, " +
                                                                    "strStreet2 = @strStreet2, " +
                                                                    "strCity = @strCity, " +
                                                                    "strProvince = @strProvince, " +
                                                                    "strPostal = @strPostal, " +
                                                                    "strPhone = @strPhone, " +
                                                                    "strCellPhone = @strCellPhone, " +
                                                                    "strFax = @strFax, " +
                                                                    "strEmail = @strEmail, " +
                                                                    "strVAT = @strVAT, " +
                                                                    "strCK = @strCK, " +
                                                                    "decBalDue = @decBalDue, " +
                                                                    "decYTDPurch = @decYTDPurch, " +
                                                                    "decOpenOrders = @decOpenOrders, " +
                                                                    "intDelMethod = @intDelMethod, " +
                                                                    "bitInventoryVendor = @bitInventoryVendor, " +
                                                                    "bitExpenseVendor = @bitExpenseVendor, " +
                                                                    "intExpAcct = @intExpAcct, " +
                                                                    "bitInactive = @bitInactive, " +
                                                                    "dteLastUpdated = @dteLastUpdated, " +
                                                                    "strContact = @strContact, " +
                                                                    "strField1 = @strField1, " +
                                                                    "strField2 = @strField2, " +
                                                                    "strField3 = @strField3, " +
                                                                    "strField4 = @strField4, " +
                                                                    "strField5 = @strField5, " +
                                                                    "strField6 = @strField6, " +
                                                                    "strTaxCode = @strTaxCode, " +
                                                                    "dteSince = @dteSince, " +
                                                                    "strNotes = @strNotes, " +
                                                                    "strVendDesc = @strVendDesc, " +
                                                                    "strCountry = @strCountry, " +
                                                                    "strTerm = @strTerm, " +
                                                                    "intDept = @intDept, " +
                                                                    "strCurrency = @strCurrency, " +
                                                                    "decBalDueF = @decBalDueF, " +
                                                                    "decYTDPurchF = @decYTDPurchF, " +
                                                                    "decOpenOrdersF = @decOpenOrdersF, " +
                                                                    "strField7 = @strField7, " +
                                                                    "strField8 = @strField8, " +
                                                                    "strField9 = @strField9, " +
                                                                    "strField10 = @strField10, " +
                                                                    "strField11 = @strField11, " +
                                                                    "strField12 = @strField12, " +
                                                                    "strVendCategory = @strVendCategory, " +
                                                                    "strCountryCode = @strCountryCode, " +
                                                                    "strTenderType = @strTenderType, " +
                                                                    "decTradeDiscPerc = @decTradeDiscPerc, " +
                                                                    "bitWithholdTax = @bitWithholdTax, " +
                                                                    "strWithholdTaxCode = @strWithholdTaxCode," +
                                                                    "bitInvWorkflowNew = @bitInvWorkflowNew, " +
                                                                    "bitInvWorkflowGRV = @bitInvWorkflowGRV," +
                                                                    "bitInvWorkflowPO = @bitInvWorkflowPO," +
                                                                    "strWebsite = @strWebsite, " +
                                                                    "strBuyerName = @strBuyerName, " +
                                                                    "intGLNumberAP = @intGLNumberAP," +
                                                                    "intGLNumberPrePay = @intGLNumberPrePay " +
                                                                    "where strVendName = @strVendName";
                    }
                }

                // Every parameter is added whether or not the chosen statement names it. Only the
                // names that appear in the CommandText take effect.
                command.Parameters.AddWithValue("@strVendName", vendor.Number);
                // AddWithValue infers each SQL type from the .NET value, so strings go as Unicode
                // text and decimals as decimal. Text properties here are stored exactly as given,
                // empty strings included, unless a branch below maps empty to NULL.
                command.Parameters.AddWithValue("@strStreet1", vendor.Street1);
                command.Parameters.AddWithValue("@strStreet2", vendor.Street2);
                command.Parameters.AddWithValue("@strCity", vendor.City);
                command.Parameters.AddWithValue("@strProvince", vendor.Province);
                command.Parameters.AddWithValue("@strPostal", vendor.Postal);
                command.Parameters.AddWithValue("@strPhone", vendor.PhoneNumber);
                command.Parameters.AddWithValue("@strCellPhone", vendor.CellNumber);
                command.Parameters.AddWithValue("@strFax", vendor.FaxNumber);
                command.Parameters.AddWithValue("@strEmail", vendor.EmailMain);
                command.Parameters.AddWithValue("@strVAT", vendor.VATNumber);
                command.Parameters.AddWithValue("@strCK", vendor.CKNumber);
                // The three local totals and the three foreign ones at @decBalDueF onward are
                // written from the object. The two statements after the main one then recompute
                // all six, so the values the vendor carried do not survive in the table.
                command.Parameters.AddWithValue("@decBalDue", vendor.BalanceDue);
                command.Parameters.AddWithValue("@decYTDPurch", vendor.YTDPurchases);
                command.Parameters.AddWithValue("@decOpenOrders", vendor.OpenOrders);
                // The enum value is passed as it is, and AddWithValue maps it by its underlying
                // integer type.
                command.Parameters.AddWithValue("@intDelMethod", vendor.DeliveryMethod);
                // For INVENTORY or EXPENSE, the only two values GetDetails produces, exactly one
                // of these two flags is true.
                command.Parameters.AddWithValue("@bitInventoryVendor", (vendor.VendorType == VendorType.INVENTORY));
                command.Parameters.AddWithValue("@bitExpenseVendor", (vendor.VendorType == VendorType.EXPENSE));

                // Only expense vendors carry an expense account. Inventory vendors store NULL.
                if (vendor.VendorType == VendorType.EXPENSE)
                {
                    command.Parameters.AddWithValue("@intExpAcct", vendor.ExpenseAccount);
                }
                else
                {
                    command.Parameters.AddWithValue("@intExpAcct", DBNull.Value);
                }
                command.Parameters.AddWithValue("@bitInactive", vendor.InActive);
                // The last-updated stamp is taken from the local machine clock at save time. Any
                // value set on the vendor object is ignored.
                command.Parameters.AddWithValue("@dteLastUpdated", DateTime.Now);
                command.Parameters.AddWithValue("@strContact", vendor.Contact);
                command.Parameters.AddWithValue("@strField1", vendor.Field01);
                command.Parameters.AddWithValue("@strField2", vendor.Field02);
                command.Parameters.AddWithValue("@strField3", vendor.Field03);
                command.Parameters.AddWithValue("@strField4", vendor.Field04);
                command.Parameters.AddWithValue("@strField5", vendor.Field05);
                command.Parameters.AddWithValue("@strField6", vendor.Field06);
                // The tax code is written as it stands. For a new vendor, GetDetails has already
                // supplied the default or thrown, so a vendor loaded that way reaches this point
                // with a non-empty code.
                command.Parameters.AddWithValue("@strTaxCode", vendor.TaxCode);
                // dteSince comes from the object, unlike dteLastUpdated. GetDetails loads it from
                // column 29, so a round trip keeps the original date.
                command.Parameters.AddWithValue("@dteSince", vendor.Since);
                command.Parameters.AddWithValue("@strNotes", vendor.Notes);

                // @uID appears only in the insert statements; updates never change it.
                if (action == Action.Add)
                {
                    // GetDetails never reads column 31 into ID, so the value inserted here is
                    // whatever the caller set on the object.
                    command.Parameters.AddWithValue("@uID", vendor.ID);
                }

                command.Parameters.AddWithValue("@strVendDesc", vendor.Name);
                command.Parameters.AddWithValue("@strCountry", vendor.Country);
                command.Parameters.AddWithValue("@strTerm", vendor.Term.Name);

                // Department 0 means "none" and is stored as NULL. GetDetails leaves the property
                // unset when the column is NULL.
                if (vendor.Department == 0)
                {
                    command.Parameters.AddWithValue("@intDept", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@intDept", vendor.Department);
                }

                // The currency is stored as given. For a new vendor, GetDetails has already set it
                // to the home currency.
                command.Parameters.AddWithValue("@strCurrency", vendor.CurrencyCode);
                command.Parameters.AddWithValue("@decBalDueF", vendor.BalanceDueF);
                command.Parameters.AddWithValue("@decYTDPurchF", vendor.YTDPurchasesF);
                command.Parameters.AddWithValue("@decOpenOrdersF", vendor.OpenOrdersF);
                command.Parameters.AddWithValue("@strField7", vendor.Field07);
                command.Parameters.AddWithValue("@strField8", vendor.Field08);
                command.Parameters.AddWithValue("@strField9", vendor.Field09);
                command.Parameters.AddWithValue("@strField10", vendor.Field10);
                command.Parameters.AddWithValue("@strField11", vendor.Field11);
                command.Parameters.AddWithValue("@strField12", vendor.Field12);

                // A missing category is stored as NULL. A Term or TenderType is required, because
                // their Name properties are read without a null check.
                if (vendor.Category == null)
                {
                    command.Parameters.AddWithValue("@strVendCategory", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strVendCategory", vendor.Category.Name);
                }

                // The country code, like the category and the withholding and GL codes below, is
                // stored as NULL when empty. Most other text columns, such as Street1 or Notes,
                // keep an empty string instead.
                if (vendor.CountryCode.Length == 0)
                {
                    command.Parameters.AddWithValue("@strCountryCode", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strCountryCode", vendor.CountryCode);
                }

                command.Parameters.AddWithValue("@strTenderType", vendor.TenderType.Name);
                command.Parameters.AddWithValue("@decTradeDiscPerc", vendor.TradeDiscount);

                //  11-01-04 - release 12.19
                if (Common.Release == Release.Update_2)
                {
                    // These Update_2 parameters use the same version thresholds as the statements
                    // that name them, so each chosen statement finds every parameter it uses.
                    // Under Debug none are added, and none are named.
                    if (Common.DatabaseVersion >= 1119)
                    {
                        command.Parameters.AddWithValue("@bitWithholdTax", vendor.WithHoldingTax);
                        // An empty withholding code is stored as NULL, and a non-empty one is
                        // stored as text.
                        if (vendor.WithHoldingTaxCode.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strWithholdTaxCode", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strWithholdTaxCode", vendor.WithHoldingTaxCode);
                        }
                    }

                    if (Common.DatabaseVersion >= 1122)
                    {
                        //  In Update 2, the Invoice Record had 3 fields changed to be booleans
                        command.Parameters.AddWithValue("@bitInvWorkflowNew", vendor.InvoiceWorkflowNew);
                        command.Parameters.AddWithValue("@bitInvWorkflowGRV", vendor.InvWorkflowGRV);
                        command.Parameters.AddWithValue("@bitInvWorkflowPO", vendor.InvWorkflowPO);
                    }

                    if (Common.DatabaseVersion >= 1162)
                    {
                        // The website is written as given, so an empty one stays an empty string.
                        // GetDetails reads it back only when the column is not NULL.
                        command.Parameters.AddWithValue("@strWebsite", vendor.WebSite);
                    }

                    if (Common.DatabaseVersion >= 1319)
                    {
                        // The buyer name is always written as NULL, matching GetDetails, which
                        // always reads it back as empty.
                        command.Parameters.AddWithValue("@strBuyerName", DBNull.Value);
                    }

                    if (Common.DatabaseVersion >= 1356)
                    {
                        // An empty GL account is stored as NULL rather than as an empty string.
                        if (vendor.AccountGLNumberAP.Length > 0)
                        {
                            command.Parameters.AddWithValue("@intGLNumberAP", vendor.AccountGLNumberAP);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@intGLNumberAP", DBNull.Value);
                        }

                        if (vendor.AccountGLNumberPrePay.Length > 0)
                        {
                            command.Parameters.AddWithValue("@intGLNumberPrePay", vendor.AccountGLNumberPrePay);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@intGLNumberPrePay", DBNull.Value);
                        }
                    }

                    if (action == Action.Add)
                    {
                        if (Common.DatabaseVersion >= 1378)
                        {
                            // The document-password value is the vendor number encrypted with this
                            // key, and it is written only when a vendor is added on schema 1378 or
                            // later. The update statements never set strDocPassword, so an update
                            // leaves the stored value as it was.
                            string key = "<DOC_PASSWORD_ENCRYPTION_KEY>";
                            command.Parameters.AddWithValue("@strDocPassword", Configuration.Encryption.EncryptString(vendor.Number, key));
                        }
                    }
                    
                }

                // Rows counts only the main insert or update. The two recalculations below run
                // whether it is 0 or not, and for a number with no row they change nothing.
                int Rows = command.ExecuteNonQuery();

                //  Run to ensure totals in vendor is correct
                SqlCommand cmdUpdOpenOrdersTotal = new SqlCommand("UPDATE tblVendors SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @Vend1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0), decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decBuyQty) * DTL.decBuyQtyRemain, 2)) FROM tblOrderDocP HDR INNER JOIN tblOrderDocPDT DTL ON HDR.strOrdPDocID = DTL.strOrdPDocID WHERE HDR.strVendName = @Vend1 AND (HDR.bitCleared = 0) AND (HDR.intDocType = 1)), 0) WHERE strVendName = @Vend2", connection, transaction);
                // The open-orders statement above works over the lines of this vendor's orders
                // with bitCleared 0 and intDocType 1. For each line it takes decLineTotExc divided
                // by decBuyQty times decBuyQtyRemain, rounds to 2 places and sums. For example, a
                // line of 100.00 for 4 units with 1 still remaining adds ROUND(100 / 4 * 1, 2) =
                // 25.00. ISNULL turns an empty sum into 0, and the same formula over the F columns
                // fills decOpenOrdersF.
                cmdUpdOpenOrdersTotal.Parameters.AddWithValue("@Vend1", vendor.Number);
                // Both parameters carry the same vendor number. @Vend1 filters the two subqueries,
                // and @Vend2 picks the row that is updated.
                cmdUpdOpenOrdersTotal.Parameters.AddWithValue("@Vend2", vendor.Number);
                cmdUpdOpenOrdersTotal.ExecuteNonQuery();

                //  Run to ensure totals in vendor is correct
                SqlCommand cmdUpdTotals = new SqlCommand("update tblVendors set decBalDue = (select isnull(sum(tblVendTransDT.decAmount), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurch = (select isnull(sum(decTotal), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), decBalDueF = (select isnull(sum(tblVendTransDT.decAmountF), 0) from tblVendTrans inner join tblVendTransDT on tblVendTrans.lngVendTrID = tblVendTransDT.lngVendTrID where tblVendTrans.strVendName = @Vendor and tblVendTransDT.bitReversed = 0), decYTDPurchF = (select isnull(sum(decTotalF), 0) from tblInvoiceDocP where strVendName = @Vendor and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts) where strVendName = @Vendor", connection, transaction);
                // The statement above sets decBalDue to the sum of decAmount over this vendor's
                // transaction detail lines with bitReversed 0. It sets decYTDPurch to the sum of
                // decTotal over its invoices with bitHistoryTrans 0 dated on or after the year
                // start, and the F columns repeat both with the foreign amounts. For example,
                // unreversed amounts of 500 and -200 give a balance of 300. Invoices of 120 dated
                // before the year start and 80 after it give 80. Each sum is 0 when nothing
                // matches.
                cmdUpdTotals.Parameters.AddWithValue("@Vendor", vendor.Number);
                // The year start comes from Classes.mSysVariables.dteCurrentYearBegan. The
                // comparison is >=, so an invoice journalled on that date counts toward the year.
                cmdUpdTotals.Parameters.AddWithValue("@CurrentYrStarts", Classes.mSysVariables.dteCurrentYearBegan);
                cmdUpdTotals.ExecuteNonQuery();

                // Exists reflects only the rows touched by the main insert or update. An update
                // for a vendor number that is not in the table touches 0 rows, so it returns false
                // without throwing. The totals recalculated above are not copied back into the
                // vendor object.
                vendor.Exists = (Rows > 0);
                result = vendor.Exists;
            }
            catch (Exception ex)
            {
                // Exceptions are rethrown after the out parameter is assigned, so the compiler's
                // definite-assignment rule is met on every path.
                newVendor = vendor;
                result = false;
                throw ex;
            }

            // newVendor is the same object that was passed in; only its Exists flag has changed.
            newVendor = vendor;
            return result;
        }

        //------------------------------------------------------------------

        public static string CheckVendorInvNumber(string vendorNumber, string vendorInvNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Returns the ID of one invoice document already recorded for this vendor with this
            // supplier invoice number. If there is none, it returns an empty string, because
            // Convert.ToString turns a null scalar into "".
            bool closeConnectionWhenFinished = true;
            string existingInvoiceNumber = "";

            try
            {
                // Ownership follows the same rule as the other readers: the connection is opened
                // here only if it was not already Open, and only then closed in the finally block.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    closeConnectionWhenFinished = false;
                }

                    // TOP 1 has no ORDER BY, so when several documents match, any one of them may
                    // be returned. Callers should treat the result only as "exists or not" plus an
                    // example ID.
                    string sqlStr = "SELECT Top 1 strInvPDocID FROM tblInvoiceDocP WHERE (strVendInvNo = @SQVendInvNo) AND (strVendName = @SQVendName)";

                
                // A match needs both the vendor and the supplier invoice number to be equal. The
                // same invoice number under a different vendor is not reported.
                SqlCommand command = new SqlCommand(sqlStr, connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // Parameters are bound by name, so adding @SQVendName before @SQVendInvNo, the
                // reverse of their order in the SQL, makes no difference.
                command.Parameters.AddWithValue("@SQVendName", vendorNumber);
                command.Parameters.AddWithValue("@SQVendInvNo", vendorInvNumber);


                // ExecuteScalar returns the first column of the first row. Convert.ToString also
                // gives "" for a DBNull value, so a matching document whose ID column is NULL
                // reads the same as no match.
                existingInvoiceNumber = Convert.ToString(command.ExecuteScalar());
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (closeConnectionWhenFinished && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            // A non-empty result means this vendor and supplier invoice number pair is already
            // recorded in tblInvoiceDocP.
            return existingInvoiceNumber;
        }

        //-----------------------------------------------------------

    }
}

/*
 * Reads, searches and writes accounts-receivable customer records in SQL Server, together with
 * their tax exemptions, sales-person link and shipping locations. GetDetails builds one Customer
 * from a tblCustomers row by column ordinal, or builds new-customer defaults when no row matches.
 * GetDetailsExt adds the locations on top of that. GetAllCustomers and SearchCustomers first
 * collect customer numbers with one reader, then call GetDetailsExt for each number once that
 * reader is closed. Save picks one insert or update text by release and database version, binds a
 * superset of parameters, then recomputes stored balances and rewrites the sales link and location
 * rows. Every method shares the caller's connection and transaction through ref parameters, and
 * the schema version gates on the read side and the write side must move together when a column is
 * added.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Data.SqlClient;
using System.Data;
using NorreLio.Integration;
using NorreLio.Integration.Configuration;
using NorreLio.Classes;
using static NorreLio.Classes.mEnums;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Static data-access helpers for customer records. Each method takes the connection and
    /// transaction by reference so nested lookups share them. A method closes the connection only
    /// if it opened it.
    /// </summary>
    internal class Customers
    {
        /// <summary>
        /// Loads one customer by number, or builds a new-customer default when no row matches.
        /// Never returns null: check Exists to tell a stored customer from a default one.
        /// </summary>
        public static Customer GetDetails(string customerNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Starting from the constructor's defaults means every field this method does not
            // reach keeps that default. That covers columns read only under a later schema
            // version, nullable columns that hold NULL, and the whole row when no match exists.
            // GetDetailsExt and Save both work on the object built here, so whatever the Customer
            // constructor sets is what a new customer carries into an insert.
            Customer customer = new Customer(customerNumber);
            // Ownership flag. It stays true only if this method opens the connection. A connection
            // that was already open belongs to the caller and is left open in the finally block.
            bool close = true;

            // Every database step sits inside this try, so the finally block can give back a
            // connection this method opened. That holds whether the load succeeds or throws part
            // way through one of the lookups.
            try
            {
                // Any state other than Open counts as not open here. Reusing a connection the
                // caller left open is what lets GetDetailsExt, GetAllCustomers and SearchCustomers
                // call this method repeatedly on one connection without it being closed under
                // them.
                if (connection.State != ConnectionState.Open)
                {
                    // Opening here makes this call the owner of the connection for the rest of the
                    // method. close stays true, so the finally block returns the connection to the
                    // caller closed, as it found it.
                    connection.Open();
                }
                else
                {
                    // Marking the connection as borrowed matters when GetDetailsExt or one of the
                    // list methods calls in. Closing it here would shut the connection under their
                    // still-running loops and fail the next customer's load.
                    close = false;
                }

                // The field reads below use column ordinals, so they depend on the physical column
                // order of tblCustomers. Adding, removing or reordering columns in the table
                // shifts every index after the change.
                SqlCommand command = new SqlCommand("select * from tblCustomers where strCustName = @strCustName", connection);
                // AddWithValue infers the SQL type from the .NET string, so the number goes out as
                // an nvarchar parameter. This lookup, and the exemption and sales-person queries
                // later on, all use customerNumber exactly as passed. They do not use the
                // uppercased Number that a new customer gets further down.
                command.Parameters.AddWithValue("@strCustName", customerNumber);

                // The command must join the caller's transaction. Otherwise SqlClient rejects the
                // command while a transaction is pending on the connection.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // These hold raw key values read from the row. They are resolved into objects only
                // after the reader is disposed, because the lookups run further commands on the
                // same connection.
                string tenderType = string.Empty;
                string term = string.Empty;
                string priceList = string.Empty;
                string category = string.Empty;

                // The using block disposes the reader even if one of the conversions below throws.
                // That frees the connection before the catch rethrows and the finally block
                // decides whether to close it.
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    // HasRows is taken before Read, so Exists is false for an unknown number and
                    // all the ordinal reads are skipped.
                    customer.Exists = reader.HasRows;

                    if (customer.Exists)
                    {
                        // Only the first row is used. If duplicate customer numbers exist, the
                        // extra rows are ignored.
                        reader.Read();

                        // Ordinal 0 is the customer number, which the object already carries from
                        // the constructor, so reading starts at 1. The positional Evolution_6
                        // insert in Save lists its values in the same order these ordinals assume,
                        // from the first street line at 1 through the trade discount at 53.
                        // Convert.ToString turns a NULL text column into an empty string, so the
                        // unguarded text reads never produce null.
                        customer.Street1 = Convert.ToString(reader[1]);
                        customer.Street2 = Convert.ToString(reader[2]);
                        customer.City = Convert.ToString(reader[3]);
                        customer.Province = Convert.ToString(reader[4]);
                        customer.Postal = Convert.ToString(reader[5]);
                        customer.PhoneNumber = Convert.ToString(reader[6]);
                        customer.CellNumber = Convert.ToString(reader[7]);
                        customer.FaxNumber = Convert.ToString(reader[8]);
                        customer.EmailMain = Convert.ToString(reader[9]);
                        customer.VATNumber = Convert.ToString(reader[10]);
                        customer.CKNumber = Convert.ToString(reader[11]);
                        // Convert.ToDecimal, Convert.ToBoolean and Convert.ToDateTime throw
                        // InvalidCastException on a DBNull value. The unguarded numeric, flag and
                        // date columns in this block must therefore be non-NULL, or the whole load
                        // fails and the exception is rethrown. Save replaces this balance column
                        // with a sum over tblCustTransDT after each successful insert or update.
                        customer.BalanceDue = Convert.ToDecimal(reader[12]);
                        customer.YTDPurchases = Convert.ToDecimal(reader[13]);
                        // Save recomputes decOpenOrders from uncleared order lines after writing
                        // the row. An OpenOrders value edited on the object is therefore replaced
                        // in the database as soon as the customer is saved.
                        customer.OpenOrders = Convert.ToDecimal(reader[14]);
                        // The stored integer is cast straight to DeliveryMethods. C# accepts any
                        // int in such a cast, so a value with no named member still loads, and
                        // Save writes it back unchanged through Convert.ToInt32.
                        customer.DeliveryMethod = (DeliveryMethods)Convert.ToInt32(reader[15]);
                        // Credit control, credit limit and the interest rate read from ordinal 33
                        // are provisional. The credit block after the reader can replace them with
                        // company options, depending on IsCreditInfoSet and on whether both limit
                        // and rate are zero.
                        customer.CreditControl = Convert.ToBoolean(reader[16]);
                        customer.CreditLimit = Convert.ToDecimal(reader[17]);
                        customer.CreditHold = Convert.ToBoolean(reader[18]);
                        customer.InActive = Convert.ToBoolean(reader[19]);
                        customer.Updated = Convert.ToDateTime(reader[20]);
                        customer.Contact = Convert.ToString(reader[21]);
                        // The first six user fields sit at ordinals 22 to 27 and map to strField1
                        // to strField6. The second block, Field07 to Field12, sits at 42 to 47,
                        // after the three foreign-currency totals at 39 to 41.
                        customer.Field01 = Convert.ToString(reader[22]);
                        customer.Field02 = Convert.ToString(reader[23]);
                        customer.Field03 = Convert.ToString(reader[24]);
                        customer.Field04 = Convert.ToString(reader[25]);
                        customer.Field05 = Convert.ToString(reader[26]);
                        customer.Field06 = Convert.ToString(reader[27]);
                        // Ordinal 39 is read out of sequence here, ahead of the nullable TaxCode
                        // column.
                        customer.BalanceDueF = Convert.ToDecimal(reader[39]);

                        // The tax code column may be NULL. The guard keeps the customer's default
                        // value instead of letting a DBNull conversion through.
                        if (!reader.IsDBNull(28))
                        {
                            customer.TaxCode = Convert.ToString(reader[28]);
                        }
                        // The customer-since date has no NULL guard, so the column must hold a
                        // date. Save writes it back through @dteSince as the object holds it.
                        // dteUpdated is handled differently and is restamped with the client clock
                        // on every save.
                        customer.Since = Convert.ToDateTime(reader[29]);
                        customer.Notes = Convert.ToString(reader[30]);
                        // The price-list name is kept as plain text and assigned only on the
                        // stored-customer path, with no lookup. A default customer gets REGULAR
                        // instead, so this value never reaches an unknown number.
                        priceList = Convert.ToString(reader[31]);
                        // Ordinal 32 is skipped.
                        customer.InterestRate = Convert.ToDecimal(reader[33]);
                        // Ordinal 34 holds the descriptive name, strCustDesc, not the number.
                        // SearchCustomers matches a template's Name against the same column, and
                        // Save writes Name back through @strCustDesc.
                        customer.Name = Convert.ToString(reader[34]);
                        customer.Country = Convert.ToString(reader[35]);
                        // Save writes customer.Term.Name to strTerm. The Term object built from
                        // this text after the reader closes is therefore what decides the stored
                        // term on the next save, not this raw value.
                        term = Convert.ToString(reader[36]);

                        // Department is nullable. A NULL leaves the default value, and Save writes
                        // a 0 department back as NULL, so the two stay symmetric.
                        if (!reader.IsDBNull(37))
                        {
                            customer.Department = Convert.ToInt32(reader[37]);
                        }
                        // The currency code has no NULL guard, so a NULL reads as an empty string.
                        // Only a default customer gets the home currency from
                        // Currencies.GetHomeCurrency; a stored row with no currency keeps the
                        // empty code.
                        customer.CurrencyCode = Convert.ToString(reader[38]);
                        customer.Field07 = Convert.ToString(reader[42]);
                        customer.Field08 = Convert.ToString(reader[43]);
                        customer.Field09 = Convert.ToString(reader[44]);
                        customer.Field10 = Convert.ToString(reader[45]);
                        customer.Field11 = Convert.ToString(reader[46]);
                        customer.Field12 = Convert.ToString(reader[47]);
                        // The invoice and statement e-mail addresses are plain strings here.
                        // SearchCustomers treats an empty one as no criterion, and Save writes
                        // both back with no NULL mapping.
                        customer.EmailInvoices = Convert.ToString(reader[48]);
                        customer.EmailStatements = Convert.ToString(reader[49]);

                        // Category is nullable. A NULL leaves category as an empty string, which
                        // then goes to Categories.GetDetails as the key.
                        if (!reader.IsDBNull(50))
                        {
                            category = Convert.ToString(reader[50]);
                        }

                        // A NULL country code leaves the constructor value. Save turns an empty
                        // CountryCode into NULL, so a customer saved with no code comes back
                        // through this guard the next time it is loaded.
                        if (!reader.IsDBNull(51))
                        {
                            customer.CountryCode = Convert.ToString(reader[51]);
                        }
                        // The tender-type name has no NULL guard, so a NULL becomes an empty name
                        // before TenderTypes.GetDetails resolves it into an object.
                        tenderType = Convert.ToString(reader[52]);
                        // Trade discount at ordinal 53 is the last column the Evolution_6 layout
                        // has. Everything after this point is read only when the release is
                        // Update_2.
                        customer.TradeDiscount = Convert.ToDecimal(reader[53]);

                        // The columns from 54 onward exist only in the Update_2 schema. On other
                        // releases reading these ordinals would go past the end of the row.
                        if (Common.Release == Release.Update_2)
                        {
                            // The version checks are cumulative, not exclusive. Each block reads
                            // the columns added at its threshold, and a database runs every block
                            // whose threshold it has reached. For example, version 1150 runs the
                            // blocks for 1102, 1119, 1122, 1128 and 1144 and skips the rest. The
                            // workflow flags, website and later fields then keep their defaults.
                            if (Common.DatabaseVersion >= 1102)
                            {
                                // The credit limit override, its expiry date and the partial
                                // back-order setting have no NULL guard. On 1102 or later these
                                // columns must be non-NULL for the load to succeed. The back-order
                                // integer is cast to its enum as stored.
                                customer.CreditLimitOverride = Convert.ToDecimal(reader[54]);
                                customer.CreditLimitExpiryDate = Convert.ToDateTime(reader[55]);
                                customer.AllowPartialBackOrders = (PL_ARPartialBackorders)Convert.ToInt32(reader[56]);
                            }

                            if (Common.DatabaseVersion >= 1119)
                            {
                                // The withholding flag has no guard, while its code does, so a
                                // NULL code keeps the default. Save maps an empty
                                // WithHoldingTaxCode back to NULL, so an unset code stays NULL
                                // across a load and save.
                                customer.WithHoldingTax = Convert.ToBoolean(reader[57]);
                                if (!reader.IsDBNull(58))
                                {
                                    customer.WithHoldingTaxCode = Convert.ToString(reader[58]);
                                }
                            }

                            if (Common.DatabaseVersion >= 1122)
                            {
                                // The invoice and order document names are both nullable and keep
                                // their defaults on NULL. Save writes an empty name as NULL, so an
                                // unset name survives a load-save round trip as NULL.
                                if (!reader.IsDBNull(59))
                                {
                                    customer.DocumentNameINV = Convert.ToString(reader[59]);
                                }

                                if (!reader.IsDBNull(60))
                                {
                                    customer.DocumentNameORD = Convert.ToString(reader[60]);
                                }
                            }

                            if (Common.DatabaseVersion >= 1128)
                            {
                                // The matrix discount flag and name are read without guards.
                                // Convert.ToString turns a NULL name into an empty string. Save
                                // writes both back under bitMatrixType and strMatrixType from 1128
                                // on.
                                customer.MatrixDiscountUsed = Convert.ToBoolean(reader[61]);
                                customer.MatrixDiscountName = Convert.ToString(reader[62]);
                            }

                            if (Common.DatabaseVersion >= 1144)
                            {
                                // The parent customer number has no guard, so NULL becomes an
                                // empty string. Inserts from 1144 store an empty string in this
                                // column whatever the object holds. Only updates write this value
                                // back, through @strParentCust.
                                customer.ParentCustomer = Convert.ToString(reader[63]);

                                // Contract pricing, second contact and suburb keep null rather than an
                                // empty string when the column is NULL. Save maps a null
                                // ContractPricingName back to DBNull.
                                customer.ContractPricingName = reader[64] != DBNull.Value ? Convert.ToString(reader[64]) : null;
                            }

                            if (Common.DatabaseVersion >= 1159)
                            {
                                // The three invoice workflow flags from ordinal 65 are read
                                // without guards. SearchCustomers can filter only on the true side
                                // of each flag.
                                customer.InvoiceWorkflowNew = Convert.ToBoolean(reader[65]);
                                customer.InvoiceWorkflowDA = Convert.ToBoolean(reader[66]);
                                customer.InvoiceWorkflowSO = Convert.ToBoolean(reader[67]);
                            }
                            // Ordinals 70 and 71 come before 68 here. The order of reads does not
                            // matter for a SqlDataReader in default sequential-by-row mode.
                            if (Common.DatabaseVersion >= 1176)
                            {
                                // These two can end up null after a load. Code that reads
                                // Suburb.Length directly, as SearchCustomers does on every
                                // template, needs a non-null value there first.
                                customer.Contact2 = reader[70] != DBNull.Value ? Convert.ToString(reader[70]) : null;
                                customer.Suburb = reader[71] != DBNull.Value ? Convert.ToString(reader[71]) : null;
                            }

                            if (Common.DatabaseVersion >= 1162)
                            {
                                // Ordinal 69 is not read. In Save's column lists, the column
                                // between strWebsite and strContact2 is strRSTTerminalSync, which
                                // Save writes as an empty string.
                                customer.WebSite = Convert.ToString(reader[68]);
                            }

                            if (Common.DatabaseVersion >= 1179)
                            {
                                // The OSO e-mail at ordinal 72 has no guard, so a NULL reads as an
                                // empty string. Save writes it back from 1179 on.
                                customer.EmailOso = Convert.ToString(reader[72]);
                            }

                            // Print method, delivery method code and GL accounts may be NULL; a
                            // NULL leaves the default value, as for the department.
                            if (Common.DatabaseVersion >= 1206 && !reader.IsDBNull(73))
                            {
                                // A NULL print method keeps the constructor value. Save sends
                                // NAPrintMethod as a plain integer with no NULL mapping, so after
                                // one save the column holds that default value instead of NULL.
                                customer.NAPrintMethod = Convert.ToInt32(reader[73]);
                            }

                            if (Common.DatabaseVersion >= 1221 && !reader.IsDBNull(74))
                            {
                                // A NULL delivery method code keeps the default here. Save sends
                                // an empty DeliveryMethodCode as NULL, so an unset code stays NULL
                                // in the table.
                                customer.DeliveryMethodCode = Convert.ToString(reader[74]);
                            }

                            if (Common.DatabaseVersion >= 1356)
                            {
                                // Ordinals 75 to 86 are not read at all. In Save's insert column
                                // lists, the twelve columns between strDelMethodCode and
                                // intGLNumberAR are the ones written as fixed literals or server
                                // values. That count matches this gap.
                                if (!reader.IsDBNull(87))
                                {
                                    customer.AccountGLNumberAR = Convert.ToString(reader[87]);
                                }

                                if (!reader.IsDBNull(88))
                                {
                                    customer.AccountGLNumberDeposit = Convert.ToString(reader[88]);
                                }
                            }
                        }

                        reader.Close();
                    }
                }

                // Related objects are resolved only after the reader is disposed. A single
                // connection cannot run a second command while a reader is open unless multiple
                // active result sets are enabled.
                if (customer.Exists)
                {
                    // The three lookups run one after another on the same connection and
                    // transaction, after the reader has been disposed. If any of them throws, the
                    // load fails as a whole through the catch below.
                    customer.TenderType = TenderTypes.GetDetails(tenderType, ref connection, ref transaction);
                    customer.Term = Terms.GetDetails(Module.AR, term, ref connection, ref transaction);
                    customer.Category = Categories.GetDetails(category, ref connection, ref transaction);
                    // Pricelist is copied from the raw text, unlike tender type, term and
                    // category, which are resolved into objects. A price-list name with no
                    // matching list is carried through exactly as stored.
                    customer.Pricelist = priceList;
                }
                else
                {
                    // ToUpper uses the current culture and changes only the object's Number. The
                    // exemption and sales-person queries below still search with customerNumber as
                    // passed. A later Save writes the uppercased Number as the new key.
                    customer.Number = customer.Number.ToUpper();
                    // With no stored name, the display name starts as the uppercased number. A
                    // default customer saved without edits therefore has its name equal to its
                    // number.
                    customer.Name = customer.Number;
                    // The on-account tender, the AR default term and the first active category
                    // each come from a lookup on the shared connection. A new customer's defaults
                    // therefore follow whatever the setup tables hold at load time.
                    customer.TenderType = TenderTypes.GetOnAccount(ref connection, ref transaction);
                    customer.Term = Terms.GetDefaultTerm(Module.AR, ref connection, ref transaction);
                    customer.Category = Categories.GetFirstActiveCategory(ref connection, ref transaction);
                    // New customers start on the REGULAR price list with the home currency, the
                    // on-account tender type, the default term and the first active category.
                    customer.Pricelist = "REGULAR";
                    customer.CurrencyCode = Currencies.GetHomeCurrency(ref connection, ref transaction);

                    // A caller that preset a tax code keeps it. Otherwise the module default is
                    // required: with none configured the load fails with a user-facing exception,
                    // rather than returning a customer with no tax code.
                    if (customer.TaxCode.Length == 0)
                    {
                        string tax = TaxCodes.GetDefaultTaxCode(Module.AR, ref connection, ref transaction);

                        if (tax.Length == 0)
                        {
                            // This exception leaves through the catch below, which rethrows it, so
                            // the caller receives this exception type and message. The finally
                            // block still closes a connection this method opened.
                            throw new InvalidUserOperationException("Default Tax Code not found. Please set up the default tax code for customers in Zaltetro Accounting.");
                        }
                        customer.TaxCode = tax;
                    }
                }

                // When credit info is not marked as set, all three credit settings come from the
                // company options.
                if (!customer.IsCreditInfoSet)
                {
                    // Which branch runs depends only on IsCreditInfoSet. A default customer and a
                    // stored one follow the same credit rule, and Save later writes back whichever
                    // values result here.
                    customer.CreditControl = Common.CompanyOptions.UseCredit;
                    customer.CreditLimit = Common.CompanyOptions.CreditLimit;
                    customer.InterestRate = Common.CompanyOptions.CreditInterestRate;
                }
                else
                {
                    // When credit info is set but both limit and rate are zero, they are treated
                    // as unset and take the company defaults. Credit control itself is kept. A
                    // limit of 0 with a non-zero rate is kept as stored.
                    if (customer.CreditLimit == 0 && customer.InterestRate == 0)
                    {
                        // Worked example with company options of limit 5000 and rate 1.5. A stored
                        // pair of 0 and 0 loads as 5000 and 1.5, and a save then writes 5000 and
                        // 1.5 into the row. A stored pair of 0 and 2 loads unchanged as 0 and 2.
                        customer.CreditLimit = Common.CompanyOptions.CreditLimit;
                        customer.InterestRate = Common.CompanyOptions.CreditInterestRate;
                    }
                }

                // Tax exemptions are reloaded into a fresh collection every call, so repeated
                // loads do not accumulate entries. No rows means an empty collection, not null.
                SqlCommand exemptCmd = new SqlCommand("select strTaxName from tblCustomerEx where strCustName = @strCustName", connection);
                // Binds the same customer number as the main query and joins the same transaction,
                // so exemptions are read from the state the caller's transaction can see.
                exemptCmd.Parameters.AddWithValue("@strCustName", customerNumber);
                if (transaction != null)
                {
                    exemptCmd.Transaction = transaction;
                }
                // Assigned before the reader runs, so a customer with no exemption rows still has
                // a non-null collection.
                customer.TaxExemptions = new clTaxExemptions();

                using (SqlDataReader exmptReader = exemptCmd.ExecuteReader())
                {
                    while (exmptReader.Read())
                    {
                        // Add is called once per row in server order. The collection receives one
                        // entry for each tblCustomerEx row, including any repeated tax names.
                        customer.TaxExemptions.Add(Convert.ToString(exmptReader[0]));
                    }

                    if (exmptReader.IsClosed)
                    {
                        exmptReader.Close();
                    }
                }

                // ExecuteScalar returns only the first sales name. If several link rows exist, the
                // rest are ignored. Save keeps at most one row per customer by deleting before
                // inserting.
                SqlCommand command3 = new SqlCommand("select strSalesName from tblCustomerSales where strCustName = @strCustName", connection);
                // The sales link is looked up by the customer number as passed. For a default
                // customer, whose Number was uppercased above, this still uses the original text.
                command3.Parameters.AddWithValue("@strCustName", customerNumber);

                if (transaction != null)
                {
                    command3.Transaction = transaction;
                }
                // ExecuteScalar returns null when no row exists, and DBNull.Value when the first
                // row's strSalesName is NULL. Only the null case takes the empty-SalesPerson
                // branch. A NULL name reaches SalesPersons.GetDetails as an empty string through
                // ToString.
                object result = command3.ExecuteScalar();

                // With no link row the customer gets an empty SalesPerson. Later code reads
                // SalesName and Exists without null checks.
                if (result != null)
                {
                    // The stored sales person is loaded by name on the shared connection and
                    // transaction. The final argument is passed through exactly as
                    // SalesPersons.GetDetails defines it.
                    customer.SalesPerson = SalesPersons.GetDetails(result.ToString(), ref connection, ref transaction, true);
                }
                else
                {
                    customer.SalesPerson = new SalesPerson();
                }
            }
            catch (Exception exception)
            {
                // The reset on failure has no effect outside this method, because the exception is
                // rethrown and nothing is returned.
                customer = new Customer(customerNumber);
                throw exception;
            }
            finally
            {
                // Closes only a connection this method opened. A connection that is already closed
                // is left alone.
                if (close && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            // The return is reached only when no exception escaped. The caller therefore gets
            // either a fully populated object or an exception, never a half-loaded customer.
            return customer;
        }

        /// <summary>
        /// Same as GetDetails, plus the customer's shipping locations with country names and full
        /// sales-person details.
        /// </summary>
        public static Customer GetDetailsExt(string customerNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // GetDetails runs first and may open and close the connection itself. The ownership
            // check below is therefore made afresh after it returns.
            Customer customer = GetDetails(customerNumber, ref connection, ref transaction);
            bool close = true;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                // Location fields are read by ordinal, so the column order of tblCustomerLoc
                // matters in the same way as for tblCustomers.
                SqlCommand command = new SqlCommand("select * from tblCustomerLoc where strCustName = @strCustName", connection);
                // All location rows for the customer come back in server order, with no ORDER BY.
                // Save later deletes and reinserts them in list order, so the order seen here is
                // what the next save writes.
                command.Parameters.AddWithValue("@strCustName", customerNumber);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Each row becomes a new location object. Repeated rows therefore become
                        // repeated entries in ShippingLocations, and Save reinserts each of them.
                        CustomerShippingLocation location = new CustomerShippingLocation();
                        // Ordinal 0 holds the owning customer number, which Save binds first in
                        // its location insert. Reading therefore starts at 1 with the location
                        // name.
                        location.Name = Convert.ToString(reader[1]);
                        location.Street1 = Convert.ToString(reader[2]);
                        location.Street2 = Convert.ToString(reader[3]);
                        location.City = Convert.ToString(reader[4]);
                        location.Province = Convert.ToString(reader[5]);
                        // Street, city, province and postal code are read through Convert.ToString
                        // without guards, so NULLs become empty strings.
                        location.Postal = Convert.ToString(reader[6]);

                        // The location number column is read only on newer schemas. On older ones,
                        // Number keeps its default.
                        if (Common.DatabaseVersion > 1279)
                        {
                            location.Number = Convert.ToString(reader[7]);
                        }

                        // Route, country code and sales name are nullable. NULL leaves the
                        // location's default values.
                        if (!reader.IsDBNull(8))
                        {
                            // An empty DeliveryRoute or CountryCode is written back as NULL by
                            // Save, and NULL is left at the default here. An unset value therefore
                            // stays NULL across a load and save.
                            location.DeliveryRoute = Convert.ToString(reader[8]);
                        }

                        if (!reader.IsDBNull(9))
                        {
                            location.CountryCode = Convert.ToString(reader[9]);
                        }

                        // Only the sales name is captured while the reader is open. Full details
                        // are loaded after the reader closes, for the same
                        // one-reader-per-connection reason as in GetDetails.
                        if (!reader.IsDBNull(10))
                        {
                            SalesPerson person = new SalesPerson();
                            person.SalesName = Convert.ToString(reader[10]);
                            // The placeholder carries only SalesName until the second pass swaps
                            // it for the stored record. Until then its Exists flag is whatever a
                            // new SalesPerson reports.
                            location.SalesPerson = person;
                        }
                        // Locations are appended to the list GetDetails created. Calling this
                        // twice on the same object is not possible, because a new Customer is
                        // built each time.
                        customer.ShippingLocations.Add(location);
                    }
                    reader.Close();
                }

                // Second pass, after the reader is closed. Each location's country name is
                // resolved from its code, and any named sales person is replaced by the stored
                // record.
                foreach (CustomerShippingLocation location in customer.ShippingLocations)
                {
                    // Countries.GetCountryName runs once per location, even when several locations
                    // share a code. A customer with many locations costs that many lookups. Save
                    // then writes this looked-up name into the location's country column.
                    location.Country = Countries.GetCountryName(location.CountryCode, ref connection, ref transaction);
                    // A location without a sales name keeps a null SalesPerson here. Save
                    // dereferences item.SalesPerson, so a location loaded this way needs a
                    // SalesPerson before it is saved.
                    if (location.SalesPerson != null)
                    {
                        // The placeholder is replaced by the record GetDetails returns for that
                        // name. Save looks at that record's Exists flag: a sales person that is
                        // not stored is inserted on save when it has a name, and otherwise the
                        // location is written with a NULL sales name.
                        location.SalesPerson = SalesPersons.GetDetails(location.SalesPerson.SalesName, ref connection, ref transaction, true);
                    }
                }
            }
            catch (Exception exception)
            {
                customer = new Customer(customerNumber);
                throw exception;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            // The returned object carries everything GetDetails loaded plus the locations. An
            // exception in either phase reaches the caller instead of a partial customer.
            return customer;
        }

        /// <summary>
        /// Loads every customer with locations. Costs one query for the list plus several per
        /// customer, so the time grows with table size.
        /// </summary>
        public static List<Customer> GetAllCustomers(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // The list is filled only after every number has been read, so its order follows the
            // number list exactly.
            List<Customer> customerList = new List<Customer>();
            bool close = true;

            try
            {
                // Opening the connection before any detail load means every GetDetailsExt call
                // below finds it open, reuses it and leaves it open. The single close happens in
                // this method's finally block.
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                // Only the key column is selected, which keeps this first reader small. All other
                // data comes through GetDetailsExt.
                SqlCommand command = new SqlCommand("select strCustName from tblCustomers", connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // All numbers are collected and the reader is disposed before any detail load,
                // because GetDetailsExt runs its own commands on the same connection.
                List<string> customerNumbers = new List<string>();

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Convert.ToString makes a NULL number an empty string. That empty string
                        // is still passed on to GetDetailsExt, where it is treated like any other
                        // number.
                        customerNumbers.Add(Convert.ToString(reader[0]));
                    }
                    reader.Close();
                }
                Customer customer = null;
                // Order follows whatever order the server returned the numbers in. No ORDER BY is
                // applied.
                foreach (string customerNumber in customerNumbers)
                {
                    // Each call runs GetDetails plus one location query and one country lookup per
                    // location. For 100 customers with two locations each, that is already 300
                    // main, exemption and sales reads, 100 location reads and 200 country lookups.
                    // The tender, term, category and sales-person lookups come on top.
                    customer = GetDetailsExt(customerNumber, ref connection, ref transaction);
                    customerList.Add(customer);
                }
            }
            catch (Exception exception)
            {
                // An exception discards any partial list. The caller gets either every customer or
                // an exception.
                customerList = new List<Customer>();
                throw exception;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            // On success every customer has been loaded through GetDetailsExt. An empty table
            // gives an empty list and runs no detail loads.
            return customerList;
        }

        /// <summary>
        /// Query by example. Each customer in customerList is a template: its non-empty fields must
        /// all match exactly (AND). Results from all templates are combined (OR). Example: one
        /// template with City "X" and another with Phone "1" returns customers in X plus customers
        /// with phone 1, each listed once.
        /// </summary>
        public static List<Customer> SearchCustomers(List<Customer> customerList, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Filled only after every template search has finished, in the order matches were
            // first seen across templates.
            List<Customer> searchResults = new List<Customer>();
            bool close = true;

            try
            {
                // Opening here keeps one connection open across every template query and every
                // GetDetailsExt load below. Each nested load sees it open and leaves it open.
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                // Collects matching numbers in first-seen order. The Contains check keeps a
                // customer matched by several templates from being loaded twice.
                List<string> customerNumbers = new List<string>();
                // Every predicate has the form (column = @p or @p is null). Passing DBNull for a
                // parameter turns that condition off, so one command text serves any combination
                // of criteria. Matching is exact equality under the column collation, not a
                // substring match.
                SqlCommand command = new SqlCommand(
                    "select strCustName from tblCustomers where " +
                    "((strCustName = @strCustName) or (@strCustName is null)) and " +
                    "((strCustDesc = @strCustDesc) or (@strCustDesc is null)) and " +
                    "((strStreet1 = @strStreet1) or (@strStreet1 is null)) and " +
                    "((strStreet2 = @strStreet2) or (@strStreet2 is null)) and " +
                    "((strSuburb = @strSuburb) or (@strSuburb is null)) and " +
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
                    "((strEmailInv = @strEmailInv) or (@strEmailInv is null)) and " +
                    "((strEmailStat = @strEmailStat) or (@strEmailStat is null)) and " +
                    "((strCustCategory = @strCustCategory) or (@strCustCategory is null)) and " +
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
                    "((strField12 = @strField12) or (@strField12 is null)) and " +
                    "((bitInvWorkflowNew = @bitInvWorkflowNew) or (@bitInvWorkflowNew is null)) and " +
                    "((bitInvWorkflowDA = @bitInvWorkflowDA) or (@bitInvWorkflowDA is null)) and " +
                    "((bitInvWorkflowSO = @bitInvWorkflowSO) or (@bitInvWorkflowSO is null))", connection);
                // The transaction is set once. Parameters.Clear below resets only the parameters,
                // so the command text and transaction carry over from one template to the next.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // Templates run in list order, which fixes the result order. If template A returns
                // C2 then C1, and template B returns C1 then C3, the numbers collected are C2, C1,
                // C3.
                foreach (Customer customer in customerList)
                {
                    // Parameters are rebuilt for every template so values from the previous
                    // template cannot leak into this one.
                    command.Parameters.Clear();
                    // Empty string means "no criterion" for every text field. A search for
                    // customers whose field is actually blank is therefore not possible.
                    if (customer.Number.Length == 0)
                    {
                        // DBNull turns off the number criterion. A non-empty number on its own
                        // makes this an exact lookup of that one customer number.
                        command.Parameters.AddWithValue("@strCustName", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCustName", customer.Number);
                    }
                    // Name is compared with strCustDesc, the same column GetDetails reads into
                    // Name and Save writes from it.
                    if (customer.Name.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCustDesc", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCustDesc", customer.Name);
                    }
                    if (customer.Street1.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strStreet1", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strStreet1", customer.Street1);
                    }
                    if (customer.Street2.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strStreet2", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strStreet2", customer.Street2);
                    }
                    // A template needs a non-null Suburb because .Length is read directly.
                    // GetDetails can leave Suburb null when the column holds NULL.
                    if (customer.Suburb.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strSuburb", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strSuburb", customer.Suburb);
                    }
                    if (customer.City.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCity", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCity", customer.City);
                    }
                    if (customer.Province.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strProvince", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strProvince", customer.Province);
                    }
                    if (customer.Postal.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strPostal", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strPostal", customer.Postal);
                    }
                    if (customer.PhoneNumber.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strPhone", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strPhone", customer.PhoneNumber);
                    }
                    if (customer.CellNumber.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCellPhone", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCellPhone", customer.CellNumber);
                    }
                    if (customer.FaxNumber.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strFax", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strFax", customer.FaxNumber);
                    }
                    if (customer.EmailMain.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strEmail", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strEmail", customer.EmailMain);
                    }
                    if (customer.VATNumber.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strVAT", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strVAT", customer.VATNumber);
                    }
                    if (customer.CKNumber.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCK", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCK", customer.CKNumber);
                    }
                    // Contact is matched against strContact only. The second contact column read
                    // from 1176 on is not part of the search.
                    if (customer.Contact.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strContact", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strContact", customer.Contact);
                    }
                    // Term and Category are dereferenced. A template must carry non-null Term and
                    // Category objects even when those criteria are not wanted.
                    if (customer.Term.Name.Length == 0)
                    {
                        // A default Customer from GetDetails carries a default term, category and
                        // currency. Reusing such an object as a template turns those defaults into
                        // criteria.
                        command.Parameters.AddWithValue("@strTerm", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strTerm", customer.Term.Name);
                    }
                    // CurrencyCode is compared with strCurrency. A template built by GetDetails
                    // for an unknown number carries the home currency, which restricts its results
                    // to that currency.
                    if (customer.CurrencyCode.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCurrency", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCurrency", customer.CurrencyCode);
                    }
                    if (customer.EmailInvoices.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strEmailInv", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strEmailInv", customer.EmailInvoices);
                    }
                    if (customer.EmailStatements.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strEmailStat", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strEmailStat", customer.EmailStatements);
                    }
                    // An empty category name means no criterion here, while Save stores an empty
                    // category as NULL. A search therefore cannot pick out customers that have no
                    // category.
                    if (customer.Category.Name.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCustCategory", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCustCategory", customer.Category.Name);
                    }
                    if (customer.CountryCode.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strCountryCode", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strCountryCode", customer.CountryCode);
                    }
                    // Field01 to Field12 bind to parameters named strField1 to strField12, without
                    // the leading zero. Those match the column names in the query text.
                    if (customer.Field01.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField1", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField1", customer.Field01);
                    }
                    if (customer.Field02.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField2", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField2", customer.Field02);
                    }
                    if (customer.Field03.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField3", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField3", customer.Field03);
                    }
                    if (customer.Field04.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField4", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField4", customer.Field04);
                    }
                    if (customer.Field05.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField5", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField5", customer.Field05);
                    }
                    if (customer.Field06.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField6", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField6", customer.Field06);
                    }
                    if (customer.Field07.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField7", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField7", customer.Field07);
                    }
                    if (customer.Field08.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField8", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField8", customer.Field08);
                    }
                    if (customer.Field09.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField9", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField9", customer.Field09);
                    }
                    if (customer.Field10.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField10", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField10", customer.Field10);
                    }
                    if (customer.Field11.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField11", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField11", customer.Field11);
                    }
                    if (customer.Field12.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strField12", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strField12", customer.Field12);
                    }
                    // For the workflow flags only true is a criterion. False is sent as NULL,
                    // meaning "either", so a search cannot ask for customers with a flag turned
                    // off.
                    if (!customer.InvoiceWorkflowNew)
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowNew", DBNull.Value);
                    }
                    else
                    {
                        // A true flag goes out as a bool, which SQL Server compares with bit 1.
                        command.Parameters.AddWithValue("@bitInvWorkflowNew", customer.InvoiceWorkflowNew);
                    }
                    if (!customer.InvoiceWorkflowDA)
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowDA", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowDA", customer.InvoiceWorkflowDA);
                    }
                    if (!customer.InvoiceWorkflowSO)
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowSO", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowSO", customer.InvoiceWorkflowSO);
                    }
                    // One round trip per template. An empty customerList runs no query and returns
                    // an empty list.
                    using (SqlDataReader reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string customerNumber = Convert.ToString(reader[0]);

                            // Blank customer numbers in the result are skipped.
                            if (customerNumber.Length > 0 && !customerNumbers.Contains(customerNumber))
                            {
                                // List.Contains is a linear scan. With many matches, the cost of
                                // removing repeats grows with the square of the number of
                                // customers found.
                                customerNumbers.Add(customerNumber);
                            }
                        }
                        reader.Close();
                    }
                }
                Customer tempCust = null;
                // Full details are loaded only after all searches finish and every reader is
                // closed.
                foreach (string customerNumber in customerNumbers)
                {
                    // Each number is loaded in full through GetDetailsExt on the open connection.
                    // A number that no longer matches a row at this point comes back as
                    // GetDetails' default customer, as any unknown number would.
                    tempCust = GetDetailsExt(customerNumber, ref connection, ref transaction);
                    searchResults.Add(tempCust);
                }
            }
            catch (Exception exception)
            {
                searchResults = new List<Customer>();
                throw exception;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            // An empty template list, or templates that match nothing, returns an empty list and
            // runs no detail loads.
            return searchResults;
        }

        /// <summary>
        /// Inserts or updates one customer and its dependent rows: sales-person link and shipping
        /// locations. It then recalculates stored balances and open orders. Runs on the caller's
        /// connection and transaction and never opens or closes the connection. The connection must
        /// already be open.
        /// </summary>
        public static bool Save(Action action, Customer customer, ref SqlConnection connection, ref SqlTransaction transaction, out Customer newCustomer)
        {
            // Stays false unless the main statement touches at least one row. Only then is it set
            // from Exists at the end of the try block.
            bool returnValue = false;

            try
            {
                // This one command carries the main insert or update. The follow-on statements use
                // their own commands, each built with the connection and transaction together.
                SqlCommand command = new SqlCommand();
                command.Connection = connection;
                // Every command in this method is bound to the same transaction. A failure part
                // way through can then be rolled back by the caller as one unit.
                command.Transaction = transaction;

                // An action other than Insert or Update, or a release other than Evolution_6 or
                // Update_2, leaves CommandText empty. ExecuteNonQuery then throws
                // InvalidOperationException, and nothing is written.
                if (action == Action.Insert)
                {
                    // The Evolution_6 insert lists no column names, so its value order must match
                    // the physical column order of tblCustomers exactly.
                    if (Common.Release == Release.Evolution_6)
                    {
                        // These 54 values are the columns GetDetails reads at ordinals 0 to 53, in
                        // the same order. That includes uID at 32 and the foreign year-to-date and
                        // open-order totals at 40 and 41.
                        command.CommandText = "insert into tblCustomers values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc)";
                    }

                    // Update_2 picks exactly one statement by schema version. The ranges are
                    // half-open and contiguous from below 1102 upward, so each version matches a
                    // single branch. A new range must keep them non-overlapping, or a later branch
                    // silently overwrites an earlier one.
                    if (Common.Release == Release.Update_2)
                    {
                        // The lowest range is open at the bottom, so any version below 1102 uses
                        // this base statement.
                        if (Common.DatabaseVersion < 1102)
                        {
                            // Naming the columns means this statement carries the same 54 values
                            // as the Evolution_6 one without depending on the physical column
                            // order.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                 "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, " +
                                 "strField4,strField5,strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, " +
                                 "decBalDueF,decYTDPurchF,decOpenOrdersF,strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, " +
                                 "strCountryCode,strTenderType,decTradeDiscPerc) values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                 "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                 "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                 "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                 "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                 "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc)";
                        }

                        if (Common.DatabaseVersion >= 1102 && Common.DatabaseVersion < 1119)
                        {
                            // Adds the credit limit override, its expiry date and the partial
                            // back-order setting. They are bound from parameters that exist once
                            // the version is 1102 or later.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                  "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                  "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                  "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                  "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders) values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, @dteCreditLimitExpiryDate, @intPartialBackorders)";
                        }

                        if (Common.DatabaseVersion >= 1119 && Common.DatabaseVersion < 1122)
                        {
                            // Adds the withholding tax flag and code, whose parameters are added
                            // from 1119. An empty code goes out as NULL.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                  "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                  "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                  "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                  "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode) values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, @dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode)";
                        }

                        if (Common.DatabaseVersion >= 1122 && Common.DatabaseVersion < 1128)
                        {
                            // Adds the invoice and order form document names. Each is sent as NULL
                            // when empty.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                  "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                  "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                  "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                  "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName) " +
                                  "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, " +
                                  "@strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, " +
                                  "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, " +
                                  "@strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, " +
                                  "@strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                  "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName)";
                        }

                        if (Common.DatabaseVersion >= 1128 && Common.DatabaseVersion < 1144)
                        {
                            // Adds the matrix discount flag and name, bound as the object holds
                            // them.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                  "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                  "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                  "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                  "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType) " +
                                  "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, " +
                                  "@strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, " +
                                  "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, " +
                                  "@strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, " +
                                  "@strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                  "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType)";
                        }

                        // From 1144 strParentCust is written as '' and strValueBased as NULL on
                        // insert. The parent-customer and contract-pricing parameters are used
                        // only by the update statement.
                        if (Common.DatabaseVersion >= 1144 && Common.DatabaseVersion < 1159)
                        {
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, " +
                                "@strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, " +
                                "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, " +
                                "@strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, " +
                                "@strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL)";

                        }

                        if (Common.DatabaseVersion >= 1159 && Common.DatabaseVersion < 1162)
                        {
                            // Adds the three invoice workflow flags after the parent-customer
                            // empty string and the NULL contract-pricing value.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, " +
                                "@strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, @decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, " +
                                "@strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, " +
                                "@strCountry, @strTerm, @intDept, @strCurrency, @decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, " +
                                "@strField12, @strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO)";
                        }

                        if (Common.DatabaseVersion >= 1162 && Common.DatabaseVersion < 1173)
                        {
                            // Adds the website, bound from the object as is.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite)";
                        }

                        if (Common.DatabaseVersion >= 1173 && Common.DatabaseVersion < 1176)
                        {
                            // Adds the terminal-sync column. The parameter section fills it with
                            // an empty string.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync)";
                        }

                        if (Common.DatabaseVersion >= 1176 && Common.DatabaseVersion < 1179)
                        {
                            // Adds the second contact and the suburb. Each is sent as NULL when
                            // the object holds null.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb)";
                        }

                        if (Common.DatabaseVersion >= 1179 && Common.DatabaseVersion < 1206)
                        {
                            // Adds the OSO e-mail address.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso)";
                        }

                        if (Common.DatabaseVersion >= 1206 && Common.DatabaseVersion < 1221)
                        {
                            // Adds the print method as the object's integer value, with no NULL
                            // mapping.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod)";
                        }

                        if (Common.DatabaseVersion >= 1221 && Common.DatabaseVersion < 1317)
                        {
                            // Adds the delivery method code, sent as NULL when empty. This range
                            // is wider than the steps that follow and reaches 1317.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode)";
                        }

                        // From 1317 the eight new columns are inserted as fixed literals (zeros
                        // and NULLs) rather than taken from the customer. Their values must line
                        // up one-for-one with the column list.
                        if (Common.DatabaseVersion >= 1317 && Common.DatabaseVersion < 1322)
                        {
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0)";
                        }

                        if (Common.DatabaseVersion >= 1322 && Common.DatabaseVersion < 1324)
                        {
                            // Adds bitExclCommission as a literal 0 after the eight literals
                            // introduced at 1317.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0)";
                        }

                        if (Common.DatabaseVersion >= 1324 && Common.DatabaseVersion < 1335)
                        {
                            // Adds streComPassword as a literal NULL.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL)";
                        }


                        // From 1335 dteRowUpdated is stamped with the server's GETDATE(), not the
                        // client clock used for dteUpdated.
                        if (Common.DatabaseVersion >= 1335 && Common.DatabaseVersion < 1353)
                        {
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword,dteRowUpdated) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL,GETDATE())";
                        }

                        if (Common.DatabaseVersion >= 1353 && Common.DatabaseVersion < 1356)
                        {
                            // Adds geoCoord as a literal NULL, placed after the server time stamp.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword,dteRowUpdated, geoCoord) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL,GETDATE(),NULL)";
                        }

                        // The GL account columns are fed from the string-named parameters, which
                        // are sent as DBNull when empty.
                        if (Common.DatabaseVersion >= 1356 && Common.DatabaseVersion < 1367)
                        {
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword,dteRowUpdated, geoCoord, intGLNumberAR, intGLNumberDeposit) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL,GETDATE(),NULL,@strAccountGLNumberAR, @straccountGLNumberDeposit)";
                        }


                        if (Common.DatabaseVersion >= 1367 && Common.DatabaseVersion < 1378)
                        {
                            // Adds imgPicture as a literal NULL, so a new row starts with NULL in
                            // that column.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword,dteRowUpdated, geoCoord, intGLNumberAR, intGLNumberDeposit, imgPicture) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL,GETDATE(),NULL,@strAccountGLNumberAR, @straccountGLNumberDeposit,NULL)";
                        }

                        // This is the only insert range open at the top, so every version from
                        // 1378 up lands here. A later column needs this bound narrowed and a new
                        // branch added, or this statement stays in use.
                        if (Common.DatabaseVersion >= 1378)
                        {
                            // Adds strDocPassword. It is bound to the encrypted value the
                            // parameter section computes only for inserts at this version.
                            command.CommandText = "insert into tblCustomers (strCustName,strStreet1,strStreet2,strCity,strProvince,strPostal,strPhone,strCellPhone,strFax,strEmail,strVAT,strCK,decBalDue,decYTDPurch, " +
                                "decOpenOrders,intDelMethod,bitCreditCtrl,decCreditLimit,bitCreditHold,bitInactive,dteUpdated,strContact,strField1,strField2,strField3, strField4,strField5, " +
                                "strField6,strTaxCode,dteSince,strNotes,strPricelist,uID,decIntRate,strCustDesc,strCountry,strTerm,intDept,strCurrency, decBalDueF,decYTDPurchF,decOpenOrdersF, " +
                                "strField7,strField8,strField9,strField10,strField11,strField12,strEmailInv,strEmailStat,strCustCategory, strCountryCode,strTenderType,decTradeDiscPerc," +
                                "decCreditLimitOverride,dteCreditLimitExpiryDate,intPartialBackorders,bitWithholdTax,strWithholdTaxCode, strINVFormDocName,strORDFormDocName,bitMatrixType,strMatrixType, " +
                                "strParentCust,strValueBased,bitInvWorkflowNew,bitInvWorkflowDA,bitInvWorkflowSO, strWebsite,strRSTTerminalSync,strContact2,strSuburb,strEmailOso,intNAPrintMethod,strDelMethodCode," +
                                "strField13,strField14,strField15,strField16,strFacebook,strLinkedIn,strField17,strField18,bitExclCommission,streComPassword,dteRowUpdated, geoCoord, intGLNumberAR, intGLNumberDeposit, imgPicture, strDocPassword) " +
                                "values (@strCustName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, " +
                                "@strPhone, @strCellPhone, @strFax, @strEmail, @strVAT, @strCK, @decBalDue, @decYTDPurch, @decOpenOrders, @intDelMethod, @bitCreditCtrl, " +
                                "@decCreditLimit, @bitCreditHold, @bitInactive, @dteUpdated, @strContact, @strField1, @strField2, @strField3, @strField4, @strField5, " +
                                "@strField6, @strTaxCode, @dteSince, @strNotes, @strPricelist, @uID, @decIntRate, @strCustDesc, @strCountry, @strTerm, @intDept, @strCurrency, " +
                                "@decBalDueF, @decYTDPurchF, @decOpenOrdersF, @strField7, @strField8, @strField9, @strField10, @strField11, @strField12, " +
                                "@strEmailInv, @strEmailStat, @strCustCategory, @strCountryCode, @strTenderType, @decTradeDiscPerc, @decCreditLimitOverride, " +
                                "@dteCreditLimitExpiryDate, @intPartialBackorders, @bitWithholdTax, @strWithholdTaxCode, @strINVFormDocName, @strORDFormDocName, @bitMatrixType, @strMatrixType, '', NULL " +
                                ", @bitInvWorkflowNew, @bitInvWorkflowDA, @bitInvWorkflowSO, @strWebsite, @strRSTTerminalSync, @strContact2, @strSuburb, @strEmailOso,@intNAPrintMethod,@strDelMethodCode,0,0,0,0,NULL,NULL,0,0,0,NULL,GETDATE(),NULL,@strAccountGLNumberAR, @straccountGLNumberDeposit,NULL,@strDocPassword)";
                        }
                    }
                }
                else if (action == Action.Update)
                {
                    // None of the update statements sets strCustName or uID. The WHERE clause
                    // matches on strCustName, so Save cannot change a customer's number.
                    if (Common.Release == Release.Evolution_6)
                    {
                        command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                            "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                            "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                            "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                            "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                            "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                            "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc where strCustName = @strCustName";
                    }

                    if (Common.Release == Release.Update_2)
                    {
                        // As with inserts, the update ranges are half-open and contiguous from
                        // below 1102 up to the open range at 1356. Exactly one update text is
                        // chosen per version.
                        if (Common.DatabaseVersion < 1102)
                        {
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1102 && Common.DatabaseVersion < 1119)
                        {
                            // Adds the credit override, its expiry date and the partial back-order
                            // setting.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc, " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1119 && Common.DatabaseVersion < 1122)
                        {
                            // Adds the withholding flag and code.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1122 && Common.DatabaseVersion < 1128)
                        {
                            // Adds the invoice and order form document names.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1128 && Common.DatabaseVersion < 1144)
                        {
                            // Adds the matrix discount flag and name.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1144 && Common.DatabaseVersion < 1159)
                        {
                            // Inserts store a literal empty string and NULL for these two columns.
                            // Updates instead write strParentCust and strValueBased from the
                            // object, with a null contract-pricing name becoming NULL.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1159 && Common.DatabaseVersion < 1162)
                        {
                            // Adds the three invoice workflow flags.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1162 && Common.DatabaseVersion < 1173)
                        {
                            // Adds the website.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1173 && Common.DatabaseVersion < 1176)
                        {
                            // Adds strRSTTerminalSync. Every update from 1173 on therefore
                            // overwrites that column with an empty string.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1176 && Common.DatabaseVersion < 1179)
                        {
                            // Adds the second contact and suburb, with null sent as NULL.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1179 && Common.DatabaseVersion < 1206)
                        {
                            // Adds the OSO e-mail address.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb,strEmailOso = @strEmailOso where strCustName = @strCustName";
                        }

                        if (Common.DatabaseVersion >= 1206 && Common.DatabaseVersion < 1221)
                        {
                            // Adds the print method.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb,strEmailOso = @strEmailOso,intNAPrintMethod = @intNAPrintMethod  where strCustName = @strCustName";
                        }

                        // This update range ends at 1335 while the matching insert ranges split at
                        // 1317, 1322 and 1324. The update branches do not follow the insert
                        // boundaries one-to-one.
                        if (Common.DatabaseVersion >= 1221 && Common.DatabaseVersion < 1335)
                        {
                            // Adds the delivery method code. Columns that inserts from 1317 fill
                            // with literals, such as the extra fields and the commission flag, are
                            // not set by any update statement.
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb,strEmailOso = @strEmailOso,intNAPrintMethod = @intNAPrintMethod, " +
                                "strDelMethodCode = @strDelMethodCode where strCustName = @strCustName";
                        }

                        // From 1335 updates also stamp dteRowUpdated with server time.
                        if (Common.DatabaseVersion >= 1335 && Common.DatabaseVersion < 1356)
                        {
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb,strEmailOso = @strEmailOso,intNAPrintMethod = @intNAPrintMethod, " +
                                "strDelMethodCode = @strDelMethodCode, dteRowUpdated = GETDATE() where strCustName = @strCustName";
                        }

                        // Only from 1356 does an update write the GL account numbers. Earlier
                        // schema versions leave those columns untouched on update.
                        if (Common.DatabaseVersion >= 1356)
                        {
                            command.CommandText = "update tblCustomers set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, strPhone = @strPhone, " +
                                "strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, strVAT = @strVAT, strCK = @strCK, decBalDue = @decBalDue, decYTDPurch = @decYTDPurch, decOpenOrders = @decOpenOrders, intDelMethod = @intDelMethod, " +
                                "bitCreditCtrl = @bitCreditCtrl, decCreditLimit = @decCreditLimit, bitCreditHold = @bitCreditHold, bitInactive = @bitInactive, dteUpdated = @dteUpdated, strContact = @strContact, strField1 = @strField1, " +
                                "strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strTaxCode = @strTaxCode, dteSince = @dteSince, strNotes = @strNotes, strPricelist = @strPricelist, " +
                                "decIntRate = @decIntRate, strCustDesc = @strCustDesc, strCountry = @strCountry, strTerm = @strTerm, intDept = @intDept, strCurrency = @strCurrency, decBalDueF = @decBalDueF, " +
                                "decYTDPurchF = @decYTDPurchF, decOpenOrdersF = @decOpenOrdersF, strField7 = @strField7, strField8 = @strField8, strField9 = @strField9, strField10 = @strField10, strField11 = @strField11, " +
                                "strField12 = @strField12, strEmailInv = @strEmailInv, strEmailStat = @strEmailStat, strCustCategory = @strCustCategory, strCountryCode = @strCountryCode, strTenderType = @strTenderType, decTradeDiscPerc = @decTradeDiscPerc,  " +
                                "decCreditLimitOverride = @decCreditLimitOverride, dteCreditLimitExpiryDate = @dteCreditLimitExpiryDate, intPartialBackorders = @intPartialBackorders, bitWithholdTax = @bitWithholdTax, strWithholdTaxCode = @strWithholdTaxCode, " +
                                "strINVFormDocName = @strINVFormDocName, strORDFormDocName = @strORDFormDocName, bitMatrixType = @bitMatrixType, strMatrixType = @strMatrixType, strParentCust = @strParentCust, strValueBased = @strValueBased, " +
                                "bitInvWorkflowNew = @bitInvWorkflowNew, bitInvWorkflowDA = @bitInvWorkflowDA, bitInvWorkflowSO = @bitInvWorkflowSO, strWebsite = @strWebsite, strRSTTerminalSync = @strRSTTerminalSync, strContact2 = @strContact2, strSuburb = @strSuburb,strEmailOso = @strEmailOso,intNAPrintMethod = @intNAPrintMethod, " +
                                "strDelMethodCode = @strDelMethodCode, dteRowUpdated = GETDATE(),intGLNumberAR = @strAccountGLNumberAR,intGLNumberDeposit = @straccountGLNumberDeposit where strCustName = @strCustName";
                        }
                    }
                }

                // The parameters below are a superset. Each one is added whenever its column
                // exists at the current version, whether or not the chosen statement names it. A
                // parameter the text does not reference is sent but unused. A parameter the text
                // references but that is not added makes the command fail.
                command.Parameters.AddWithValue("@strCustName", customer.Number);
                // Parameters are matched by name, so the order they are added here does not need
                // to follow any statement. The Evolution_6 insert is positional only in how its
                // values map to columns, not in how parameters are bound.
                command.Parameters.AddWithValue("@strStreet1", customer.Street1);
                command.Parameters.AddWithValue("@strStreet2", customer.Street2);
                command.Parameters.AddWithValue("@strCity", customer.City);
                command.Parameters.AddWithValue("@strProvince", customer.Province);
                command.Parameters.AddWithValue("@strPostal", customer.Postal);
                command.Parameters.AddWithValue("@strPhone", customer.PhoneNumber);
                command.Parameters.AddWithValue("@strCellPhone", customer.CellNumber);
                command.Parameters.AddWithValue("@strFax", customer.FaxNumber);
                command.Parameters.AddWithValue("@strEmail", customer.EmailMain);
                command.Parameters.AddWithValue("@strVAT", customer.VATNumber);
                command.Parameters.AddWithValue("@strCK", customer.CKNumber);
                // Balance due, year-to-date purchases and open orders are written as the object
                // holds them. The recalculations that run once the main statement succeeds then
                // replace them, inside the same transaction.
                command.Parameters.AddWithValue("@decBalDue", customer.BalanceDue);
                command.Parameters.AddWithValue("@decYTDPurch", customer.YTDPurchases);
                command.Parameters.AddWithValue("@decOpenOrders", customer.OpenOrders);
                // The delivery method is stored as its integer enum value, matching the
                // Convert.ToInt32 read in GetDetails.
                command.Parameters.AddWithValue("@intDelMethod", Convert.ToInt32(customer.DeliveryMethod));
                command.Parameters.AddWithValue("@bitCreditCtrl", customer.CreditControl);
                command.Parameters.AddWithValue("@decCreditLimit", customer.CreditLimit);
                command.Parameters.AddWithValue("@bitCreditHold", customer.CreditHold);
                command.Parameters.AddWithValue("@bitInactive", customer.InActive);
                // dteUpdated always takes the client clock at save time. Any Updated value on the
                // customer object is ignored.
                command.Parameters.AddWithValue("@dteUpdated", DateTime.Now);
                command.Parameters.AddWithValue("@strContact", customer.Contact);
                command.Parameters.AddWithValue("@strField1", customer.Field01);
                command.Parameters.AddWithValue("@strField2", customer.Field02);
                command.Parameters.AddWithValue("@strField3", customer.Field03);
                command.Parameters.AddWithValue("@strField4", customer.Field04);
                command.Parameters.AddWithValue("@strField5", customer.Field05);
                command.Parameters.AddWithValue("@strField6", customer.Field06);
                // The tax code has no NULL mapping, unlike category and country code. An empty
                // TaxCode is therefore stored as an empty string.
                command.Parameters.AddWithValue("@strTaxCode", customer.TaxCode);
                command.Parameters.AddWithValue("@dteSince", customer.Since);
                command.Parameters.AddWithValue("@strNotes", customer.Notes);
                command.Parameters.AddWithValue("@strPriceList", customer.Pricelist);

                if (action == Action.Insert)
                {
                    // uID appears only in the insert statements. It is added only for inserts.
                    command.Parameters.AddWithValue("@uID", customer.ID);
                }
                command.Parameters.AddWithValue("@decIntRate", customer.InterestRate);
                command.Parameters.AddWithValue("@strCustDesc", customer.Name);
                command.Parameters.AddWithValue("@strCountry", customer.Country);
                // Term and TenderType are dereferenced for their names, so the object needs
                // non-null Term and TenderType. GetDetails assigns both on the stored-customer
                // path and on the default path.
                command.Parameters.AddWithValue("@strTerm", customer.Term.Name);

                // Department 0 means "none" and is stored as NULL. GetDetails leaves the default
                // when it reads NULL, so 0 round-trips.
                if (customer.Department == 0)
                {
                    command.Parameters.AddWithValue("@intDept", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@intDept", customer.Department);
                }
                command.Parameters.AddWithValue("@strCurrency", customer.CurrencyCode);
                // The foreign-currency balance, year-to-date and open orders go out as held. Each
                // is recalculated after the main statement succeeds.
                command.Parameters.AddWithValue("@decBalDueF", customer.BalanceDueF);
                command.Parameters.AddWithValue("@decYTDPurchF", customer.YTDPurchasesF);
                command.Parameters.AddWithValue("@decOpenOrdersF", customer.OpenOrdersF);
                command.Parameters.AddWithValue("@strField7", customer.Field07);
                command.Parameters.AddWithValue("@strField8", customer.Field08);
                command.Parameters.AddWithValue("@strField9", customer.Field09);
                command.Parameters.AddWithValue("@strField10", customer.Field10);
                command.Parameters.AddWithValue("@strField11", customer.Field11);
                command.Parameters.AddWithValue("@strField12", customer.Field12);
                command.Parameters.AddWithValue("@strEmailInv", customer.EmailInvoices);
                command.Parameters.AddWithValue("@strEmailStat", customer.EmailStatements);

                // Empty category and country code are stored as NULL, not as an empty string.
                if (customer.Category.Name.Length == 0)
                {
                    command.Parameters.AddWithValue("@strCustCategory", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strCustCategory", customer.Category.Name);
                }

                if (customer.CountryCode.Length == 0)
                {
                    command.Parameters.AddWithValue("@strCountryCode", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strCountryCode", customer.CountryCode);
                }

                command.Parameters.AddWithValue("@strTenderType", customer.TenderType.Name);
                command.Parameters.AddWithValue("@decTradeDiscPerc", customer.TradeDiscount);

                // The version-gated parameters follow the same thresholds as the statement
                // branches above. A new schema version needs its parameter added here and its
                // column added to the branch text.
                if (Common.Release == Release.Update_2)
                {
                    // Nothing below runs for Evolution_6, whose statements reference none of these
                    // parameters.
                    if (Common.DatabaseVersion >= 1102)
                    {
                        command.Parameters.AddWithValue("@decCreditLimitOverride", customer.CreditLimitOverride);
                        command.Parameters.AddWithValue("@dteCreditLimitExpiryDate", customer.CreditLimitExpiryDate);
                        // The back-order enum is sent as its integer value, mirroring the cast
                        // from an integer in GetDetails.
                        command.Parameters.AddWithValue("@intPartialBackorders", (int)customer.AllowPartialBackOrders);
                    }

                    if (Common.DatabaseVersion >= 1119)
                    {
                        command.Parameters.AddWithValue("@bitWithholdTax", customer.WithHoldingTax);

                        // WithHoldingTaxCode, the two document names, DeliveryMethodCode and the
                        // two GL numbers are tested with .Length. Each must be non-null on the
                        // object when its version block runs.
                        if (customer.WithHoldingTaxCode.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strWithholdTaxCode", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strWithholdTaxCode", customer.WithHoldingTaxCode);
                        }
                    }

                    if (Common.DatabaseVersion >= 1122)
                    {
                        if (customer.DocumentNameINV.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strINVFormDocName", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strINVFormDocName", customer.DocumentNameINV);
                        }

                        if (customer.DocumentNameORD.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strORDFormDocName", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strORDFormDocName", customer.DocumentNameORD);
                        }
                    }

                    if (Common.DatabaseVersion >= 1128)
                    {
                        command.Parameters.AddWithValue("@bitMatrixType", customer.MatrixDiscountUsed);
                        command.Parameters.AddWithValue("@strMatrixType", customer.MatrixDiscountName);
                    }

                    if (Common.DatabaseVersion >= 1144)
                    {
                        // ParentCustomer is bound as is. Inserts from 1144 store an empty string
                        // in that column instead, so this value takes effect only through an
                        // update.
                        command.Parameters.AddWithValue("@strParentCust", customer.ParentCustomer);

                        // A null contract-pricing name is stored as NULL. An empty string is
                        // stored as an empty string.
                        if (customer.ContractPricingName == null)
                        {
                            command.Parameters.AddWithValue("@strValueBased", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strValueBased", customer.ContractPricingName);
                        }
                    }

                    if (Common.DatabaseVersion >= 1159)
                    {
                        command.Parameters.AddWithValue("@bitInvWorkflowNew", customer.InvoiceWorkflowNew);
                        command.Parameters.AddWithValue("@bitInvWorkflowDA", customer.InvoiceWorkflowDA);
                        command.Parameters.AddWithValue("@bitInvWorkflowSO", customer.InvoiceWorkflowSO);
                    }

                    if (Common.DatabaseVersion >= 1162)
                    {
                        command.Parameters.AddWithValue("@strWebsite", customer.WebSite);
                    }

                    // The terminal-sync column is always written empty. The customer object does
                    // not supply it.
                    if (Common.DatabaseVersion >= 1173)
                    {
                        command.Parameters.AddWithValue("@strRSTTerminalSync", string.Empty);
                    }

                    if (Common.DatabaseVersion >= 1176)
                    {
                        // Mapping null to DBNull mirrors GetDetails, which loads these two as null
                        // from NULL columns. A NULL therefore survives a load followed by a save.
                        command.Parameters.AddWithValue("@strContact2", (object)customer.Contact2 ?? DBNull.Value);
                        command.Parameters.AddWithValue("@strSuburb", (object)customer.Suburb ?? DBNull.Value);
                    }

                    if (Common.DatabaseVersion >= 1179)
                    {
                        command.Parameters.AddWithValue("@strEmailOso", customer.EmailOso);
                    }

                    if (Common.DatabaseVersion >= 1206)
                    {
                        command.Parameters.AddWithValue("@intNAPrintMethod", customer.NAPrintMethod);
                    }

                    if (Common.DatabaseVersion >= 1221)
                    {
                        if (customer.DeliveryMethodCode.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strDelMethodCode", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strDelMethodCode", customer.DeliveryMethodCode);
                        }
                    }

                    // GL account numbers: empty means NULL. Only the update statement uses these
                    // parameters.
                    if (Common.DatabaseVersion >= 1356)
                    {
                        // Empty GL account numbers go out as NULL into intGLNumberAR and
                        // intGLNumberDeposit. GetDetails reads both back through Convert.ToString
                        // and leaves the defaults on NULL.
                        if (customer.AccountGLNumberAR.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strAccountGLNumberAR", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strAccountGLNumberAR", customer.AccountGLNumberAR);
                        }

                        if (customer.AccountGLNumberDeposit.Length == 0)
                        {
                            command.Parameters.AddWithValue("@straccountGLNumberDeposit", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@straccountGLNumberDeposit", customer.AccountGLNumberDeposit);
                        }
                    }

                    // The document password is set only on insert, derived from the customer
                    // number. Updates never change it.
                    if (Common.DatabaseVersion >= 1378 && action == Action.Insert)
                    {
                        string key = "ENCRYPTION_KEY_PLACEHOLDER";
                        // Only inserts at 1378 or later add this parameter, and only the 1378
                        // insert text names it. Updates therefore neither bind nor change the
                        // stored document password. The value is whatever Encryption.EncryptString
                        // returns for the customer number and the local key.
                        command.Parameters.AddWithValue("@strDocPassword", Encryption.EncryptString(customer.Number,key));
                        
                    }
                }

                // For an update, zero rows means no customer with this number exists. Every
                // follow-on step is then skipped and the method reports false.
                int numRows = command.ExecuteNonQuery();

                // For an insert the count is normally one. For an update it is the number of rows
                // with this customer number. A count of zero skips every recalculation and
                // child-row rewrite below.
                if (numRows > 0)
                {
                    // Recomputes open orders from uncleared orders of type 1 as unit price times
                    // quantity remaining, with each line rounded to 2 places. Example: line total
                    // 100.00, quantity 4, remaining 3 gives 75.00. No open lines gives 0 through
                    // ISNULL. A line with quantity 0 would divide by zero.
                    SqlCommand updateOpenOrdersCommand = new SqlCommand(
                        "UPDATE tblCustomers SET decOpenOrders = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExc / DTL.decQty) * DTL.decQtyRemaining, 2)) " +
                        "FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) and (HDR.intDocType = 1)), 0), " +
                        "decOpenOrdersF = ISNULL((SELECT SUM(ROUND((DTL.decLineTotExcF / DTL.decQty) * DTL.decQtyRemaining, 2)) " +
                        "FROM tblOrderDoc HDR INNER JOIN tblOrderDocDT DTL ON HDR.strOrdDocID = DTL.strOrdDocID WHERE HDR.strCustName = @Cust1 AND (HDR.bitCleared = 0) and (HDR.intDocType = 1)), 0) WHERE strCustName = @Cust2", connection, transaction);
                    // The same customer number is bound twice because the statement uses two
                    // parameter names for it.
                    updateOpenOrdersCommand.Parameters.AddWithValue("@Cust1", customer.Number);
                    updateOpenOrdersCommand.Parameters.AddWithValue("@Cust2", customer.Number);
                    // This runs before the balance recalculation. The two statements write
                    // different columns, so their order does not change the stored result.
                    updateOpenOrdersCommand.ExecuteNonQuery();

                    // Overwrites the balance and year-to-date values just saved from the object
                    // with sums from the transaction and invoice tables. The stored figures
                    // therefore always reflect the ledger after a save, whatever the caller passed
                    // in. Reversed detail lines and history invoices are excluded. YTD counts
                    // invoices dated on or after the current year start.
                    SqlCommand updateCommand = new SqlCommand(
                        "update tblCustomers set decBalDue = (select isnull(sum(tblCustTransDT.decAmount), 0) from tblCustTrans inner join tblCustTransDT on tblCustTrans.lngCustTrID = " +
                        "tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0), decYTDPurch = (select isnull(sum(decTotal), 0) from tblInvoiceDoc where " +
                        "strCustName = @Customer and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts), decBalDueF = (select isnull(sum(tblCustTransDT.decAmountF), 0) from tblCustTrans inner join " +
                        "tblCustTransDT on tblCustTrans.lngCustTrID = tblCustTransDT.lngCustTrID where tblCustTrans.strCustName = @Customer and tblCustTransDT.bitReversed = 0), decYTDPurchF = " +
                        "(select isnull(sum(decTotalF), 0) from tblInvoiceDoc where strCustName = @Customer and bitHistoryTrans = 0 and dteJournalDate >= @CurrentYrStarts) where strCustName = @Customer", connection, transaction);

                    // @Customer appears several times in the statement text, and one named
                    // parameter serves every occurrence.
                    updateCommand.Parameters.AddWithValue("@Customer", customer.Number);
                    // The year start comes from mSysVariables.dteCurrentYearBegan, and the test is
                    // >=. An invoice journal-dated on that exact day counts towards year-to-date;
                    // one dated the day before does not.
                    updateCommand.Parameters.AddWithValue("@CurrentYrStarts", mSysVariables.dteCurrentYearBegan);
                    updateCommand.ExecuteNonQuery();

                    // A named sales person is saved first, as an update if it exists or an insert
                    // if not, so the link row below can refer to a stored record. If that save
                    // reports failure, the customer is given an empty SalesPerson and no link is
                    // written.
                    if (customer.SalesPerson.SalesName.Length > 0)
                    {
                        // Each branch passes the current object in and receives the saved record
                        // through the out parameter. result decides whether that record replaces
                        // it.
                        SalesPerson salesPerson = null;
                        bool result = false;
                        if (customer.SalesPerson.Exists)
                        {
                            result = SalesPersons.Save(
                                Action.Update,
                                customer.SalesPerson,
                                ref connection,
                                ref transaction,
                                out salesPerson);
                        }
                        else
                        {
                            result = SalesPersons.Save(
                                Action.Insert,
                                customer.SalesPerson,
                                ref connection,
                                ref transaction,
                                out salesPerson);
                        }

                        if (result)
                        {
                            // The out value replaces the object only on success. Its Exists flag
                            // then decides, below, whether the link row is written.
                            customer.SalesPerson = salesPerson;
                        }
                        else
                        {
                            customer.SalesPerson = new SalesPerson();
                        }
                    }
                    // The link row is always deleted and rewritten. A customer whose sales person
                    // was cleared ends up with no link row, and there is at most one row per
                    // customer.
                    SqlCommand deleteSaleCommand = new SqlCommand("delete from tblCustomerSales where strCustName = @strCustName", connection, transaction);
                    deleteSaleCommand.Parameters.AddWithValue("@strCustName", customer.Number);
                    deleteSaleCommand.ExecuteNonQuery();

                    // The link is written only for a sales person that now exists with a name. A
                    // failed or skipped save leaves the customer unlinked.
                    if (customer.SalesPerson.Exists && customer.SalesPerson.SalesName.Length > 0)
                    {
                        // Inserted after the delete above, so the table ends with either this one
                        // row or none for the customer.
                        SqlCommand salesCommand = new SqlCommand("insert into tblCustomerSales(strCustName, strSalesName) values (@strCustName, @strSalesName)", connection, transaction);
                        salesCommand.Parameters.AddWithValue("@strCustName", customer.Number);
                        salesCommand.Parameters.AddWithValue("@strSalesName", customer.SalesPerson.SalesName);
                        salesCommand.ExecuteNonQuery();
                    }

                    // Existing locations are replaced only when the object has at least one. An
                    // empty list leaves the stored locations unchanged, so saving a customer never
                    // removes its last location.
                    if (customer.ShippingLocations.Count > 0)
                    {
                        SqlCommand deleteLocationCommand = new SqlCommand("delete from tblCustomerLoc where strCustName = @strCustName", connection, transaction);
                        deleteLocationCommand.Parameters.AddWithValue("@strCustName", customer.Number);
                        deleteLocationCommand.ExecuteNonQuery();
                    }

                    // Each location is reinserted in list order. A duplicate location in the list
                    // is inserted twice.
                    foreach (CustomerShippingLocation item in customer.ShippingLocations)
                    {
                        // A location's sales person is created on the fly if it has a name but is
                        // not stored yet. If that save returns false, the location keeps the
                        // unsaved object and is written with a NULL sales name below.
                        if (!item.SalesPerson.Exists && item.SalesPerson.SalesName.Length > 0)
                        {
                            try
                            {
                                SalesPerson person = null;
                                if (SalesPersons.Save(Action.Insert, item.SalesPerson, ref connection, ref transaction, out person))
                                {
                                    item.SalesPerson = person;
                                }
                            }
                            catch (Exception exception)
                            {
                                throw exception;
                            }
                        }

                        string sqlInsert = "";
                        // The location inserts list no column names, so the value order must match
                        // the physical column order of tblCustomerLoc for each schema range. The
                        // base statement applies below 1221.
                        sqlInsert = "insert into tblCustomerLoc values (@strCustName, @strLocName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strCountry, @strDelRouteCode, @strCountryCode, @strSalesName)";

                        // The location statement ranges split at 1221, 1280 and 1357,
                        // independently of the customer insert ranges. Each step adds trailing
                        // values: delivery method code and distance, then number, then geo
                        // coordinates.
                        if (Common.DatabaseVersion >= 1221 && Common.DatabaseVersion < 1280)
                        {
                            sqlInsert = "insert into tblCustomerLoc values (@strCustName, @strLocName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strCountry, @strDelRouteCode, @strCountryCode, @strSalesName,@strDelMethodCode,@decDistance)";
                        }

                        if (Common.DatabaseVersion >= 1280 && Common.DatabaseVersion < 1357)
                        {
                            sqlInsert = "insert into tblCustomerLoc values (@strCustName, @strLocName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strCountry, @strDelRouteCode, @strCountryCode, @strSalesName,@strDelMethodCode,@decDistance,@strNumber)";
                        }

                        if (Common.DatabaseVersion >= 1357)
                        {
                            sqlInsert = "insert into tblCustomerLoc values (@strCustName, @strLocName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strCountry, @strDelRouteCode, @strCountryCode, @strSalesName,@strDelMethodCode,@decDistance,@strNumber,@geoCoord)";
                        }

                        // Each location gets its own command on the shared connection and
                        // transaction. If any location insert fails and the caller rolls back, the
                        // customer changes are undone with it.
                        SqlCommand insertSaleCommand = new SqlCommand(sqlInsert, connection, transaction);
                        insertSaleCommand.Parameters.AddWithValue("@strCustName", customer.Number);
                        insertSaleCommand.Parameters.AddWithValue("@strLocName", item.Name);
                        insertSaleCommand.Parameters.AddWithValue("@strStreet1", item.Street1);
                        insertSaleCommand.Parameters.AddWithValue("@strStreet2", item.Street2);
                        insertSaleCommand.Parameters.AddWithValue("@strCity", item.City);
                        insertSaleCommand.Parameters.AddWithValue("@strProvince", item.Province);
                        insertSaleCommand.Parameters.AddWithValue("@strPostal", item.Postal);
                        // Country is written from the object's text. GetDetailsExt fills it from
                        // Countries.GetCountryName, so a loaded location saves the looked-up name.
                        insertSaleCommand.Parameters.AddWithValue("@strCountry", item.Country);

                        if (item.DeliveryRoute.Length > 0)
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strDelRouteCode", item.DeliveryRoute);
                        }
                        else
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strDelRouteCode", DBNull.Value);
                        }

                        if (item.CountryCode.Length > 0)
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strCountryCode", item.CountryCode);
                        }
                        else
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strCountryCode", DBNull.Value);
                        }

                        // Only a stored sales person is linked. Otherwise the column is NULL.
                        if (item.SalesPerson.Exists && item.SalesPerson.SalesName.Length > 0)
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strSalesName", item.SalesPerson.SalesName);
                        }
                        else
                        {
                            insertSaleCommand.Parameters.AddWithValue("@strSalesName", DBNull.Value);
                        }

                        // Parameters are added for the same version thresholds that choose the
                        // statement above, so every placeholder is bound.
                        if (Common.DatabaseVersion >= 1221)
                        {
                            // An empty delivery method code on the location is stored as NULL.
                            if (item.DelMethodCode.Length > 0)
                            {
                                insertSaleCommand.Parameters.AddWithValue("@strDelMethodCode", item.DelMethodCode);
                            }
                            else
                            {
                                insertSaleCommand.Parameters.AddWithValue("@strDelMethodCode", DBNull.Value);
                            }

                            if (item.Distance.ToString().Length > 0)
                            {
                                insertSaleCommand.Parameters.AddWithValue("@decDistance", item.Distance);
                            }
                            else
                            {
                                insertSaleCommand.Parameters.AddWithValue("@decDistance", 0);
                            }
                        }

                        if (Common.DatabaseVersion >= 1280)
                        {
                            // An empty location number is stored as NULL. The parameter exists
                            // only from 1280, the same version at which the statement first names
                            // it.
                            if (item.Number.Length > 0)
                            {
                                insertSaleCommand.Parameters.AddWithValue("@strNumber", item.Number);
                            }
                            else
                            {
                                insertSaleCommand.Parameters.AddWithValue("@strNumber", DBNull.Value);
                            }
                        }

                        if (Common.DatabaseVersion >= 1357)
                        {
                            // Geo coordinates are always written as NULL.
                            insertSaleCommand.Parameters.AddWithValue("@geoCoord", DBNull.Value);
                        }
                        insertSaleCommand.ExecuteNonQuery();
                    }
                }

                // Exists mirrors whether the main insert or update touched a row. That is also the
                // return value.
                customer.Exists = numRows > 0;
                // On a zero-row update this sets Exists to false on the caller's own object, which
                // the caller also receives back through newCustomer.
                returnValue = customer.Exists;
            }
            catch (Exception exception)
            {
                // The out parameter must be assigned before leaving, even through an exception.
                // The caller gets the same object it passed in.
                newCustomer = customer;
                returnValue = false;
                throw exception;
            }
            // On success newCustomer is the same object that was passed in. It now carries the
            // saved sales person, any location sales persons created here and the updated Exists
            // flag. The recalculated balances are in the database but are not copied onto the
            // object.
            newCustomer = customer;
            return returnValue;
        }
    }
}

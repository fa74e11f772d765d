/*
 * Loads one customer from tblCustomers by customer number into a Customer, or builds a
 * new-customer default when no row matches. GetDetails reads the main row by column position, then
 * fills tender type, term and category through other lookups, applies company credit defaults, and
 * adds tax exemptions and the sales person. GetDetailsExt calls GetDetails first and then adds
 * shipping locations and their country names. Both methods take a shared connection and an
 * optional transaction. They open the connection only when it is not already open and close it
 * only when they opened it.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Integration.AR;

namespace NorreLio.Integration.GL
{
	/// <summary>
	/// Summary description for Customers.
	/// </summary>
	internal class Customers
	{
		/// <summary>
		/// Holds no state; both lookups are static.
		/// </summary>
		public Customers()
		{
		}


		/// <summary>
		/// This method queries the database for detailed information and populates a customer class.
		/// </summary>
		/// <param name="customerNumber">The customer number.</param>
		/// <param name="connection">The database connection.</param>
		/// <param name="transaction">The current transaction.</param>
		/// <returns>A populated customer class.</returns>
		public static Customer GetDetails(string customerNumber, ref SqlConnection connection, ref SqlTransaction transaction)
		{
			// Starts from the number only, so every other property keeps its declared default
			// until the reader overwrites it.
			Customer result = new Customer(customerNumber);
			// Becomes false when the caller's connection is already open, so the finally block
			// leaves that connection open for the caller.
			bool openedConnection = true;

			try
			{
				#region OPEN CONNECTION

				// Open database if not open already
				if (connection.State != ConnectionState.Open) 
				{
					connection.Open();
				} 
				else 
				{
					openedConnection = false;
				}

				#endregion
	
				#region GET CUSTOMER INFORMATION

				// Retreive the customer details
				SqlCommand command = new SqlCommand("select * from tblCustomers where strCustName = @strCustName", connection);
				// The number is bound as a parameter, and the same value is reused unchanged for
				// the exemption and sales person queries below.
				command.Parameters.AddWithValue("@strCustName", customerNumber);

				// Append to a transaction
				if (transaction != null) { command.Transaction = transaction; }

				// Values to reference afterwards
				string tenderTypeCode = string.Empty;
				// These codes are held in locals and resolved only after the reader is disposed,
				// because the lookups run their own commands on this connection, and a
				// SqlDataReader keeps its connection busy while open.
				string termCode       = string.Empty;
				string pricelistName  = string.Empty;
				string categoryCode   = string.Empty;

				using (SqlDataReader reader = command.ExecuteReader())
				{
					// HasRows decides whether the found-customer or new-customer path runs below.
					result.Exists = reader.HasRows;

					if (result.Exists == true)
					{
						// Only the first matching row is read; any further rows are ignored.
						reader.Read();

						// Columns are read by ordinal position, so the column order of
						// tblCustomers must match these indexes. Convert.ToString turns DBNull
						// into an empty string, but the decimal, boolean and date conversions
						// throw on DBNull, and the catch block rethrows that.
						result.CustName           = Convert.ToString(reader[0]);
						result.Street1            = Convert.ToString(reader[1]);
						result.Street2            = Convert.ToString(reader[2]);
						result.City               = Convert.ToString(reader[3]);
						result.Province           = Convert.ToString(reader[4]);
						result.Postal             = Convert.ToString(reader[5]);
						result.PhoneNumber        = Convert.ToString(reader[6]);
						result.CellNumber         = Convert.ToString(reader[7]);
						result.FaxNumber          = Convert.ToString(reader[8]);
						result.EmailMain          = Convert.ToString(reader[9]);
						result.VATNumber          = Convert.ToString(reader[10]);
						result.CKNumber           = Convert.ToString(reader[11]);
						result.BalanceDue         = Convert.ToDecimal(reader[12]);
						result.YTDPurchases       = Convert.ToDecimal(reader[13]);
						result.OpenOrders         = Convert.ToDecimal(reader[14]);
						result.DeliveryMethod     = (DeliveryMethods)Convert.ToInt32(reader[15]);
						// Assigning CreditControl, CreditLimit and InterestRate here sets
						// IsCreditInfoSet, which marks the customer as found for the credit step
						// below.
						result.CreditControl      = Convert.ToBoolean(reader[16]);
						result.CreditLimit        = Convert.ToDecimal(reader[17]);
						result.CreditHold         = Convert.ToBoolean(reader[18]);
						result.InActive           = Convert.ToBoolean(reader[19]);
						result.Updated            = Convert.ToDateTime(reader[20]);
						result.Contact            = Convert.ToString(reader[21]);
						result.Field01            = Convert.ToString(reader[22]);
						result.Field02            = Convert.ToString(reader[23]);
						result.Field03            = Convert.ToString(reader[24]);
						result.Field04            = Convert.ToString(reader[25]);
						result.Field05            = Convert.ToString(reader[26]);
						result.Field06            = Convert.ToString(reader[27]);
						if (!reader.IsDBNull(28)) { result.TaxCode = Convert.ToString(reader[28]); }
						result.Since              = Convert.ToDateTime(reader[29]);
						result.Notes              = Convert.ToString(reader[30]);
						// Kept aside and assigned at the end of the found branch, which for a
						// found customer is the only place Pricelist is set.
						pricelistName             = Convert.ToString(reader[31]);
						result.InterestRate       = Convert.ToDecimal(reader[33]);
						result.Name               = Convert.ToString(reader[34]);
						result.Country            = Convert.ToString(reader[35]);
						termCode                  = Convert.ToString(reader[36]);
						if (!reader.IsDBNull(37)) { result.Department   = Convert.ToInt32(reader[37]); }
						result.CurrencyCode       = Convert.ToString(reader[38]);
						result.Field07            = Convert.ToString(reader[42]);
						result.Field08            = Convert.ToString(reader[43]);
						result.Field09            = Convert.ToString(reader[44]);
						result.Field10            = Convert.ToString(reader[45]);
						result.Field11            = Convert.ToString(reader[46]);
						result.Field12            = Convert.ToString(reader[47]);
						result.EmailInvoices      = Convert.ToString(reader[48]);
						result.EmailStatements    = Convert.ToString(reader[49]);
						if (!reader.IsDBNull(50)) { categoryCode = Convert.ToString(reader[50]); }
						if (!reader.IsDBNull(51)) { result.CountryCode = Convert.ToString(reader[51]); }
						tenderTypeCode            = Convert.ToString(reader[52]);
						result.TradeDiscount      = Convert.ToDecimal(reader[53]);

						// Release Update 2
						if (Common.Release == Release.Update_2)
						{
							// These columns are read only when Common.Release is Update_2.
							// Otherwise Suburb, Contact2, WebSite and the rest keep their
							// defaults.
							result.CreditLimitOverride      = Convert.ToDecimal(reader[54]);
							result.CreditLimitExpiryDate    = Convert.ToDateTime(reader[55]);
							result.AllowPartialBackOrders   = (Classes.mEnums.PL_ARPartialBackorders)Convert.ToInt32(reader[56]);
							result.WithHoldingTax           = Convert.ToBoolean(reader[57]);
							if (!reader.IsDBNull(58)) { result.WithHoldingTaxCode = Convert.ToString(reader[58]); }
							if (!reader.IsDBNull(59)) { result.DocumentNameINV    = Convert.ToString(reader[59]); }
							if (!reader.IsDBNull(60)) { result.DocumentNameORD    = Convert.ToString(reader[60]); }
							result.MatrixDiscountUsed       = Convert.ToBoolean(reader[61]);
							result.MatrixDiscountName       = Convert.ToString(reader[62]);
							result.ParentCustomer           = Convert.ToString(reader[63]);
							// Unlike the plain conversions, these three become null rather than
							// empty when the column is DBNull.
							result.ContractPricingName      = reader[64] != DBNull.Value ? Convert.ToString(reader[64]) : null;
							result.Contact2				    = reader[70] != DBNull.Value ? Convert.ToString(reader[70]) : null;
							result.Suburb				    = reader[71] != DBNull.Value ? Convert.ToString(reader[71]) : null;
							result.WebSite                  = Convert.ToString(reader[68]);
							result.EmailOso				    = Convert.ToString(reader[72]);
						}

						reader.Close();
					}
				}
				
				// Get objects based on options
				if (result.Exists)
				{
					// Runs after the reader is closed, so each lookup can use the same connection
					// and transaction.
					result.TenderType   = TenderTypes.GetDetails(tenderTypeCode, ref connection, ref transaction);
					result.Term         = Terms.GetDetails(Module.AR, termCode, ref connection, ref transaction);
					result.Category     = AR.Categories.GetDetails(categoryCode, ref connection, ref transaction);
					result.Pricelist    = pricelistName;
				}
				else
				{
					// For an unknown customer the number is upper-cased and also used as the name.
					// For example, "abc01" gives Number and Name "ABC01", while CustName stays
					// empty.
					result.Number       = result.Number.ToUpper();
					result.Name         = result.Number;
					result.TenderType   = TenderTypes.GetOnAccount(ref connection, ref transaction);
					result.Term         = Terms.GetDefaultTerm(Module.AR, ref connection, ref transaction);
					result.Pricelist    = "REGULAR";
					result.CurrencyCode = Currencies.GetHomeCurrency(ref connection, ref transaction);
					// TaxCode is still its empty default on this path, so the module's default tax
					// code is always looked up.
					if (result.TaxCode.Length == 0)
					{
						string defaultTaxCode = TaxCodes.GetDefaultTaxCode(Module.AR, ref connection, ref transaction);
						if (defaultTaxCode.Length == 0)
						{
							// Thrown when no default tax code exists; the finally block still
							// closes a connection this method opened.
							throw new Classes.InvalidUserOperationException(
                                "Default Tax Code not found. " +
                                "Please set up the default tax code for customers in Zaltetro Accounting.");
						}
						result.TaxCode = defaultTaxCode;
					}
				}

				#endregion

				#region FOR NEW CUSTOMERS, GET CREDIT INFORMATION FROM COMPANY OPTIONS

				// For new customers, inherit credit info from the company options
				if (!result.IsCreditInfoSet)
				{
					// Reached only for customers that were not found, since a found row sets the
					// credit properties. These setters set IsCreditInfoSet as a side effect.
					result.CreditControl = Common.CompanyOptions.UseCredit;
					result.CreditLimit = Common.CompanyOptions.CreditLimit;
					result.InterestRate = Common.CompanyOptions.CreditInterestRate;
				}
				// No credit limit or interest rate set, use the company options
				else
				{
					// Example: a stored limit of 0 and rate of 0 both take the company values, but
					// a limit of 0 with a rate of 2 is kept as stored.
					if ((result.CreditLimit == decimal.Zero) && (result.InterestRate == decimal.Zero))
					{
						result.CreditLimit = Common.CompanyOptions.CreditLimit;
						result.InterestRate = Common.CompanyOptions.CreditInterestRate;
					}
				}

				#endregion

				#region GET TAX EXEMPTIONS
			
				// Runs for found and unknown customers alike. An unknown number normally returns
				// no rows and leaves an empty exemption list.
				command = new SqlCommand("select strTaxName from tblCustomerEx where strCustName = @strCustName", connection);
				command.Parameters.AddWithValue("@strCustName", customerNumber);

				// Append to a transaction
				if (transaction != null) { command.Transaction = transaction; }

				// Get tax exemptions
				result.TaxExemptions = new Classes.clTaxExemptions();
				using (SqlDataReader reader = command.ExecuteReader())
				{
					// Each row adds one tax name, in the order the reader returns them.
					while (reader.Read()) { result.TaxExemptions.Add(Convert.ToString(reader[0])); }
					if (reader.IsClosed) { reader.Close(); }
				}

				#endregion
				
				#region GET CUSTOMER SALESPERSON OVERRIDE
				
				// With no link row the customer gets an empty SalesPerson, as AR Customers does.
				command = new SqlCommand("select strSalesName from tblCustomerSales where strCustName = @strCustName", connection);
				command.Parameters.AddWithValue("@strCustName", customerNumber);

				// Append to a transaction
				if (transaction != null) { command.Transaction = transaction; }

				// Execute the command
				object salesName = command.ExecuteScalar();
				// ExecuteScalar returns null when tblCustomerSales has no row for the customer,
				// which gives an empty SalesPerson. Otherwise the first returned name is looked
				// up.
				result.SalesPerson = (salesName != null) ? SalesPersons.GetDetails(salesName.ToString(), ref connection, ref transaction, true) : new SalesPerson();

				#endregion
			}
			catch (Exception ex)
			{
				// The exception is rethrown, so callers never receive this reset object.
				result = new Customer(customerNumber);
				throw ex;
			}
			finally
			{ 
				// Close the database
				if (openedConnection && connection.State != ConnectionState.Closed) 
				{
					// Closes only a connection this call opened, so a caller's open connection and
					// transaction survive.
					connection.Close();
				}
			}

			// Reached only when every step succeeded.
			return result;
		}// method

		
		/// <summary>
		/// This method returns a populated Customer object. Included are all available child 
		/// objects such as shipping locations.
		/// </summary>
		/// <param name="customerNumber">The Customer Number.</param>
		/// <param name="connection">The database connection.</param>
		/// <param name="transaction">The transaction.</param>
		/// <returns>Populated Customer object.</returns>
		public static Customer GetDetailsExt(string customerNumber, ref SqlConnection connection, ref SqlTransaction transaction)
		{
			// Get the simple details first
			Customer result = GetDetails(customerNumber, ref connection, ref transaction);

			// GetDetails has already closed any connection it opened itself, so this method checks
			// the state again and may reopen it.
			bool openedConnection = true;

			try
			{
				#region OPEN CONNECTION

				// Open database if not open already
				if (connection.State != ConnectionState.Open) 
				{
					openedConnection = true;
					connection.Open();
				} 
				else 
				{
					openedConnection = false;
				}

				#endregion

				#region GET CUSTOMER SHIPPING LOCATIONS

				// Retreive the customer shipping locations
				SqlCommand command = new SqlCommand("select * from tblCustomerLoc where strCustName = @strCustName", connection);
				// Matched on the caller's original number, not the upper-cased one set for unknown
				// customers.
				command.Parameters.AddWithValue("@strCustName", customerNumber);

				// Append to a transaction
				if (transaction != null) { command.Transaction = transaction; }
				
				// Get the customer shipping locations
				using (SqlDataReader reader = command.ExecuteReader())
				{
					while (reader.Read()) 
					{
						// Column 0 is skipped; fields start at ordinal 1, so the tblCustomerLoc
						// column order must match.
						CustomerShippingLocation location = new CustomerShippingLocation();
						location.Name = Convert.ToString(reader[1]);
						location.Street1 = Convert.ToString(reader[2]);
						location.Street2 = Convert.ToString(reader[3]);
						location.City = Convert.ToString(reader[4]);
						location.Province = Convert.ToString(reader[5]);
						location.Postal = Convert.ToString(reader[6]);
						// Column 7 is read only when Common.DatabaseVersion is above 1279;
						// otherwise Number stays empty.
						if (Common.DatabaseVersion > 1279) { location.Number = Convert.ToString(reader[7]); }
						// DeliveryRoute and CountryCode keep their empty defaults when their
						// columns are DBNull.
						if (!reader.IsDBNull(8)) { location.DeliveryRoute = Convert.ToString(reader[8]); }
						if (!reader.IsDBNull(9)) { location.CountryCode = Convert.ToString(reader[9]); }
						// Locations are appended to the list created with the Customer, so they
						// follow the reader's row order.
						result.ShippingLocations.Add(location);
					}
					reader.Close();
				}

				#endregion

				#region GET CUSTOMER SHIPPING LOCATION NAMES

				// Country names are resolved only after the reader is disposed, because each
				// lookup issues its own command on this connection.
				foreach (CustomerShippingLocation location in result.ShippingLocations)
				{
					location.Country = Countries.GetCountryName(location.CountryCode, ref connection, ref transaction);
				}

				#endregion
			}
			catch (Exception ex)
			{
				// As in GetDetails, the rethrow means this reset value never reaches the caller.
				result = new Customer(customerNumber);
				throw ex;
			}
			finally
			{ 
				// Close the database
				if (openedConnection && connection.State != ConnectionState.Closed) 
				{
					// Closes only what this method opened, mirroring GetDetails.
					connection.Close();
				}
			}

			return result;
		}// method

	}// class
}// namespace

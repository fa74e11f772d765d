/*
 * Answers read-only XML enquiries against an accounting database: vendors, customers, purchase and
 * sales documents, customer, inventory and webstore categories, inventory locations, items,
 * adjustments and tender types. Each public method stores the setting name on Common and runs the
 * licence and compatibility checks, returning their result XML when either fails. It then takes a
 * new connection into a per-thread field and throws for refused editions. Records are read in
 * full, by date range, or by keys that a private Map helper parses from the request XML. A
 * matching private Build helper writes the records to a temporary file, reads the text back and
 * deletes the file, and the public method wraps that text in a root element whose total attribute
 * is the record count. The inventory item enquiries differ: their builder writes the root itself
 * with placeholder counts, which the caller then replaces.
 */
using System;
using System.Text;
using System.Xml;
using System.IO;
using System.Data.SqlClient;
using System.Collections.Generic;
using NorreLio.Classes;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;
using NorreLio.Integration.Inv;


namespace NorreLio.Integration
{
	/// <summary>
	/// Holds no instance state. Everything kept between calls is static: Common's shared settings,
	/// and the two thread-static database fields at the end, so separate instances on one thread
	/// share one connection and transaction. Every public enquiry that reads data assigns a fresh
	/// connection before its first lookup, so an instance can be reused or created per call. The
	/// private Map helpers turn request XML into lookup results, and the private Build helpers turn
	/// result lists into XML text.
	/// </summary>
	public class Enquiries
	{
		/// <summary>
		/// Get all the vendors.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The vendors xml string.</returns>
		public string GetVendors(string settingName)
		{
			// Delegates with an empty request. When the cleaned text has length zero, the
			// two-argument overload takes its all-vendors branch. The setting name, licence,
			// compatibility and edition gates still run first.
			return this.GetVendors(settingName, string.Empty);
		}
		/// <summary>
		/// Get the specified vendors or all the vendors.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of vendor numbers you want to retrieve.</param>
		/// <returns>The vendors xml string.</returns>
		public string GetVendors(string settingName, string xmlString)
		{
			// SettingName is static and shared, so calls on different threads use the same value.
			// Connection and transaction are kept per thread.
			Common.SettingName = settingName;
			// Declared before the try so the licence and compatibility checks can fill it through
			// their out parameters. Whatever failure XML they produce is returned unchanged to the
			// caller.
			string resultXmlString = string.Empty;
			try
			{
				// Licence and compatibility failures return their own result XML instead of
				// throwing. The edition checks below throw.
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					// This return happens before GetSqlConnection is called. A licence failure
					// therefore leaves this thread's connection field holding whatever the
					// previous enquiry on the thread stored there.
					return resultXmlString;
				}
				// The thread's connection field is replaced on every call and passed by ref to the
				// lookup helpers.
				connection = Common.GetSqlConnection();
				// The compatibility check needs a connection, so it must come after
				// GetSqlConnection. It also comes before any edition test, so an incompatible
				// database returns its result XML rather than throwing one of the edition
				// exceptions below.
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				// Both the IND and BUS editions are refused. Every enquiry in this class repeats
				// this gate.
				if (Common.Edition == DatabaseEdition.IND)
				{
					// Refusals are thrown, not returned, and they travel out through the catch at
					// the end of the method. A refused edition therefore gives the caller an
					// exception and no result XML at all, unlike the licence and compatibility
					// failures above.
					throw new InvalidUserOperationException("Vendors cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Vendors cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				// Cleaned before the length test, so input that becomes empty after cleaning is
				// treated as "all vendors".
				xmlString = Common.ReplaceUnwantedCharacters(xmlString);
				List<Vendor> vendorList = new List<Vendor>();
				// An empty request returns every vendor. Otherwise only the listed ones are
				// returned.
				if (xmlString.Length == 0)
				{
					// Both connection fields are passed by ref, so the helper may replace either
					// one. Any replacement is what the later calls in this enquiry, and later
					// enquiries on the same thread, then use.
					vendorList = Vendors.GetAllVendors(ref connection, ref transaction);
				}
				else
				{
					// MapVendors parses the request and then searches the store. The list returned
					// here therefore holds the vendors found by that search, not the objects built
					// from the request. Malformed request XML makes LoadXml throw inside the
					// mapper, and the exception reaches the caller through the catch below.
					vendorList = this.MapVendors(xmlString);
				}

				// The header is built by hand, and Convert.ToChar(34) supplies the double quote.
				// The total is the list count before building. If BuildVendorsXML fails, its error
				// is passed on.
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><vendorEnquiries total={0}{1}{0}>", Convert.ToChar(34), vendorList.Count);
				string vendorsString = string.Empty;
				if (this.BuildVendorsXML(vendorList, out vendorsString))
				{
					resultXmlString += vendorsString;
				}
				// The closing tag is appended even when the list is empty. Zero vendors give an
				// opening tag with total="0", followed directly by </vendorEnquiries>.
				resultXmlString += "</vendorEnquiries>";
			}
			catch (Exception ex)
			{
				// This is the single exit for every failure in the method: edition refusals, the
				// mappers' length checks, lookup errors and builder errors. None of them is turned
				// into result XML.
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Read and validate all the purchase documents listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <param name="documentType">The document type.</param>
		/// <param name="invalidDocumentList">List contained any invalid documents.</param>
		/// <returns>List that contains all the valid documents.</returns>
		private List<NorreLio.Integration.AP.Document> MapPurchaseDocuments(string xmlString, DocumentTypes documentType, out List<NorreLio.Integration.AP.Document> invalidDocumentList)
		{
			// documentList holds only documents whose whole child loop completed. invalidDocuments
			// receives at most one document, the one whose child threw, just before the exception
			// leaves the loop.
			List<NorreLio.Integration.AP.Document> documentList = new List<NorreLio.Integration.AP.Document>();
			List<NorreLio.Integration.AP.Document> invalidDocuments = new List<NorreLio.Integration.AP.Document>();

			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				// With no resolver set, LoadXml does not fetch external DTDs or entities named in
				// the request text. Parsing therefore depends on the request string alone.
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				XmlNodeList documentXmlNodeList = xmlDoc.GetElementsByTagName("document");
				NorreLio.Integration.AP.Document document = null;
				try
				{
					foreach (XmlNode documentXmlNode in documentXmlNodeList)
					{
						// A fresh document is made for each element and given the caller's type
						// before its children are read. Because of this, the prefix rules in the
						// docno case depend on the method's argument and never on anything in the
						// XML.
						document = new NorreLio.Integration.AP.Document();
						document.DocumentType = documentType;
						// ChildNodes also holds text and comment nodes, whose names begin with
						// '#'. None of them match a case, so they are skipped. If the same child
						// element appears twice, the later value overwrites the earlier one.
						for (int i = 0; i < documentXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = documentXmlNode.ChildNodes[i];

							// InnerText of a child that itself contains elements is the combined
							// text of all its descendants. The length limits below apply to that
							// combined text, not to any single part of it.
							switch (nestedXmlNode.Name.ToLower())
							{
								case "docno":
									// docNo starts as the raw text. At most one of the three
									// prefix rules below can change it, since each rule tests a
									// different documentType. For PQ, DN or any other purchase
									// type, the number is kept exactly as given.
									string docNo = nestedXmlNode.InnerText;
									// A bare number gets its type prefix, so "123" becomes
									// "PO-123". Numbers that already start with the prefix, in any
									// case, are kept, and an empty number stays empty.
									if (documentType == DocumentTypes.PO && !docNo.ToUpper().StartsWith("PO") && nestedXmlNode.InnerText.Length > 0)
									{
										docNo = string.Format("PO-{0}", nestedXmlNode.InnerText);
									}
									// For GV the prefix tested and added is GR, not the type's own
									// name. So "88" becomes "GR-88", while any number already
									// beginning with GR in any case is kept as it is.
									if (documentType == DocumentTypes.GV && !docNo.ToUpper().StartsWith("GR") && nestedXmlNode.InnerText.Length > 0)
									{
										docNo = string.Format("GR-{0}", nestedXmlNode.InnerText);
									}
									// The test uses the upper-cased text, but the stored value is
									// the original. A lowercase "pi-4" passes the test and is kept
									// as "pi-4"; it is neither re-cased nor given a second prefix.
									if (documentType == DocumentTypes.PI && !docNo.ToUpper().StartsWith("PI") && nestedXmlNode.InnerText.Length > 0)
									{
										docNo = string.Format("PI-{0}", nestedXmlNode.InnerText);
									}
									document.DocumentNumber = docNo;
									break;
								case "docdate":
									// documentDate is seeded with Common.DefaultDate, but a failed
									// TryParse overwrites it with DateTime.MinValue. That value is
									// never used, because DocumentDate is assigned only on
									// success.
									DateTime documentDate = Common.DefaultDate;
									// DocumentDate is only set when the text parses. For reqdate,
									// an empty or unparsable value falls back to
									// Common.DefaultDate.
									if (DateTime.TryParse(nestedXmlNode.InnerText, out documentDate))
									{
										// Going through ToShortDateString drops the time of day,
										// keeping only the date.
										document.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
									}
									break;
								case "reqdate":
									// DateTime.TryParse reads the text using the current culture.
									// The same request text can therefore give different dates, or
									// fail to parse, on machines with different regional settings.
									DateTime requiredDate = Common.DefaultDate;
									if (nestedXmlNode.InnerText.Length > 0)
									{
										// When the text is present but does not parse, TryParse
										// resets requiredDate to DateTime.MinValue before the
										// assignment below. Only an absent or empty reqdate keeps
										// Common.DefaultDate.
										DateTime.TryParse(nestedXmlNode.InnerText, out requiredDate);
									}
									// Both steps of the ToShortDateString and Convert.ToDateTime
									// round trip use the current culture, so they agree with each
									// other. For example, a parsed value at 15:30 comes back as
									// midnight of that same day.
									document.RequiredDate = Convert.ToDateTime(requiredDate.ToShortDateString());
									break;
								case "vendnumber":
									// Each limit is checked before any lookup, so an over-long
									// value fails without a database call. The exception then ends
									// the whole request, not just this one document, because it
									// leaves the loop.
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for vendor number is 50.");
									}
									// Here the vendor, term and currency are looked up even when
									// the text is empty. The sales mapper skips the term lookup
									// for empty text.
									document.Vendor = Vendors.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
								case "reference":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for reference is 50.");
									}
									document.Reference = nestedXmlNode.InnerText;
									break;
								case "additionalinfo":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for additional info is 50.");
									}
									document.AdditionalInfo = nestedXmlNode.InnerText;
									break;
								// The twelve free fields share a 100-character limit, and each
								// message names its own field number. For example, a 101-character
								// field07 fails with "The max length for field 7 is 100."
								case "field01":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 1 is 100.");
									}
									document.Field01 = nestedXmlNode.InnerText;
									break;
								case "field02":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 2 is 100.");
									}
									document.Field02 = nestedXmlNode.InnerText;
									break;
								case "field03":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 3 is 100.");
									}
									document.Field03 = nestedXmlNode.InnerText;
									break;
								case "field04":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 4 is 100.");
									}
									document.Field04 = nestedXmlNode.InnerText;
									break;
								case "field05":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 5 is 100.");
									}
									document.Field05 = nestedXmlNode.InnerText;
									break;
								case "field06":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 6 is 100.");
									}
									document.Field06 = nestedXmlNode.InnerText;
									break;
								case "field07":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 7 is 100.");
									}
									document.Field07 = nestedXmlNode.InnerText;
									break;
								case "field08":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 8 is 100.");
									}
									document.Field08 = nestedXmlNode.InnerText;
									break;
								case "field09":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 9 is 100.");
									}
									document.Field09 = nestedXmlNode.InnerText;
									break;
								case "field10":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 10 is 100.");
									}
									document.Field10 = nestedXmlNode.InnerText;
									break;
								case "field11":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 11 is 100.");
									}
									document.Field11 = nestedXmlNode.InnerText;
									break;
								case "field12":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 12 is 100.");
									}
									document.Field12 = nestedXmlNode.InnerText;
									break;
								case "notes":
									// Notes allow far more text than any other field. The test is
									// strictly greater than, so 4000 characters pass and 4001
									// throw.
									if (nestedXmlNode.InnerText.Length > 4000)
									{
										throw new InvalidUserOperationException("The max length for notes is 4000.");
									}
									document.Notes = nestedXmlNode.InnerText;
									break;
								case "term":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for terms is 50.");
									}
									// Purchase document terms are looked up with Module.AP.
									document.Term = Terms.GetDetails(Module.AP, nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
								case "currencycode":
									if (nestedXmlNode.InnerText.Length > 3)
									{
										throw new InvalidUserOperationException("The max length for currency code is 3.");
									}
									// Unlike in MapVendors, an empty currency code is not skipped:
									// it still goes to CheckIfCurrencyExists. What comes back for
									// empty text is decided by that method.
									document.CurrencyCode = Currencies.CheckIfCurrencyExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
							}
						}
						// A document is added only after every one of its children has been read.
						// The first child that throws stops the loop for all later documents too.
						documentList.Add(document);
					}
				}
				catch (Exception exception)
				{
					document.ErrorMessage = exception.Message;
					invalidDocuments.Add(document);
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			// The out list is assigned only after the try block. If LoadXml throws, the exception
			// leaves the method and neither output is set.
			invalidDocumentList = invalidDocuments;
			return documentList;
		}
		/// <summary>
		/// Retrieve the purchase orders based on the date range.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="dateFrom">Date from.</param>
		/// <param name="dateTo">Date to.</param>
		/// <returns>The purchase orders xml string.</returns>
		public string GetPurchaseOrders(string settingName, DateTime dateFrom, DateTime dateTo)
		{
			// The same gate order as GetVendors applies: setting name, licence check, new
			// connection, compatibility check, then the edition refusals. Only what is fetched and
			// built afterwards differs.
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Purchase Orders cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Purchase Orders cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// By date range. The PO type selects orders, and the range is passed straight
				// through.
				List<NorreLio.Integration.AP.Document> documentList = new Documents().GetPurchaseQuotesOrOrders(connection, DocumentTypes.PO, dateFrom, dateTo);

				// Every document enquiry, purchase or sales, uses the documentEnquiries root. Only
				// the document elements inside it vary with the document type given to the
				// builder.
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				// Passing PO makes the builder add revisionNumber and the remaining quantities on
				// each line. It also leaves out the tender, reserved and cost fields that only PI
				// and DN receive.
				if (this.BuildPurchaseDocumentsXML(documentList, DocumentTypes.PO, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the specified purchase orders.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of purchase order numbers you want to retrieve.</param>
		/// <returns>The purchase orders xml string.</returns>
		public string GetPurchaseOrders(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Purchase Orders cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Purchase Orders cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// This request is not passed through ReplaceUnwantedCharacters and has no
				// empty-request branch. It must be XML with a root element, or LoadXml inside
				// MapPurchaseDocuments throws.
				List<NorreLio.Integration.AP.Document> invalidDocuments = null;
				// The invalid list is collected but not used further. Only the documents that
				// mapped cleanly are looked up.
				List<NorreLio.Integration.AP.Document> documentList = this.MapPurchaseDocuments(xmlString, DocumentTypes.PO, out invalidDocuments);
				// The mapped documents act as keys, and the returned list holds the full stored
				// documents.
				documentList = new Documents().GetPurchaseQuotesOrOrders(connection, documentList);

				// The total counts the list returned by the store lookup, not the document
				// elements in the request. The two numbers can differ.
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				if (this.BuildPurchaseDocumentsXML(documentList, DocumentTypes.PO, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the purchase invoices and debit notes based on the date range.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="dateFrom">Date from.</param>
		/// <param name="dateTo">Date to.</param>
		/// <returns>The purchase invoices and debit notes xml string.</returns>
		public string GetPurchaseInvoices(string settingName, DateTime dateFrom, DateTime dateTo)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Purchase Invoices cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Purchase Invoices cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// PI selects invoices. The summary says debit notes come back too, through the
				// same call.
				List<NorreLio.Integration.AP.Document> documentList = new Documents().GetPurchaseInvoicesOrDebitNotes(connection, DocumentTypes.PI, dateFrom, dateTo);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				// With PI, each document gets tenderType and reserved, plus accountNumber when the
				// tender is not on account. Each line gets standardCost and lastPPUnit, and the
				// remaining-quantity fields are dropped.
				if (this.BuildPurchaseDocumentsXML(documentList, DocumentTypes.PI, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the specified purchase invoices and debit notes.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of purchase invoice numbers you want to retrieve and debit notes.</param>
		/// <returns>The purchase invoices and debit notes xml string.</returns>
		public string GetPurchaseInvoices(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Purchase Invoices cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Purchase Invoices cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// The PI type also drives the docno prefix in the mapper. A request number "12" is
				// therefore looked up as "PI-12", while "PI-12" or "pi-12" is used exactly as
				// sent.
				List<NorreLio.Integration.AP.Document> invalidDocuments = null;
				List<NorreLio.Integration.AP.Document> documentList = this.MapPurchaseDocuments(xmlString, DocumentTypes.PI, out invalidDocuments);
				documentList = new Documents().GetPurchaseInvoicesOrDebitNotes(connection, documentList);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				if (this.BuildPurchaseDocumentsXML(documentList, DocumentTypes.PI, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get customers.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The customers xml string.</returns>
		public string GetCustomers(string settingName)
		{
			// Same delegation as GetVendors(settingName): the empty request selects every customer
			// once the edition gates have passed.
			return this.GetCustomers(settingName, string.Empty);
		}
		/// <summary>
		/// Get the specified customers or all the customers.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of customer numbers you want to retrieve.</param>
		/// <returns>The customers xml string.</returns>
		public string GetCustomers(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Customers cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Customers cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				// Cleaning happens only after the edition gates. A refused edition therefore
				// throws before the request text is looked at, even if that text would later fail
				// to parse.
				xmlString = Common.ReplaceUnwantedCharacters(xmlString);
				List<Customer> customerList = new List<Customer>();
				if (xmlString.Length == 0)
				{
					// An empty request returns every customer. Otherwise only the listed ones are
					// returned.
					customerList = Customers.GetAllCustomers(ref connection, ref transaction);
				}
				else
				{
					// MapCustomers checks every field's length while parsing and resolves the
					// country, term, category, currency and sales name lookups then. Only after
					// that does it call SearchCustomers. An over-long field in any customer
					// therefore stops the search from running at all.
					customerList = this.MapCustomers(xmlString);
				}

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><customerEnquiries total={0}{1}{0}>", Convert.ToChar(34), customerList.Count);
				string customersString = string.Empty;
				if (this.BuildCustomersXML(customerList, out customersString))
				{
					resultXmlString += customersString;
				}
				resultXmlString += "</customerEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the sales orders based on the date range.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="dateFrom">Date from.</param>
		/// <param name="dateTo">Date to.</param>
		/// <returns>The sales orders xml string.</returns>
		public string GetSalesOrders(string settingName, DateTime dateFrom, DateTime dateTo)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Sales Orders cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Sales Orders cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				// The whole range is read at once and written to one temp file. The number of
				// documents between dateFrom and dateTo sets both the total attribute and the size
				// of the returned string.
				List<NorreLio.Integration.AR.Document> documentList = new Documents().GetSalesQuotesOrOrders(connection, DocumentTypes.SO, dateFrom, dateTo);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				// SO makes the sales builder write cleared and both remaining-quantity fields. It
				// skips the blocks that only SI, CN and DN receive, such as fromSO, tender,
				// reserved, systemDateTime and the line costs.
				if (this.BuildSalesDocumentsXML(documentList, DocumentTypes.SO, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the specified sales orders.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of sales order numbers you want to retrieve.</param>
		/// <returns>The sale orders xml string.</returns>
		public string GetSalesOrders(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Sales Orders cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Sales Orders cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				List<NorreLio.Integration.AR.Document> invalidDocuments = null;
				// SO request numbers get the SO- prefix when they lack it, so "300" is looked up
				// as "SO-300". The credit-note and other sales types get no prefix from the
				// mapper.
				List<NorreLio.Integration.AR.Document> documentList = this.MapSalesDocuments(xmlString, DocumentTypes.SO, out invalidDocuments);
				documentList = new Documents().GetSalesQuotesOrOrders(connection, documentList);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				if (this.BuildSalesDocumentsXML(documentList, DocumentTypes.SO, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the sales invoices and credit notes based on the date range.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="dateFrom">Date from.</param>
		/// <param name="dateTo">Date to.</param>
		/// <returns>The sales invoices and credit notes xml string.</returns>
		public string GetSalesInvoices(string settingName, DateTime dateFrom, DateTime dateTo, string strCustomer)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// strCustomer is passed through to narrow the invoices. The credit-note variant
				// passes an empty string.
				List<NorreLio.Integration.AR.Document> documentList = new Documents().GetSalesInvoicesOrCreditNotes(connection, DocumentTypes.SI, dateFrom, dateTo,strCustomer);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				// With SI the builder includes fromSO, salesOrderNumber, historyTransaction,
				// tenderType, reserved, systemDateTime, and standardCost, lastPPUnit and
				// costOfGoodsSold on each line. It omits cleared and the remaining quantities.
				if (this.BuildSalesDocumentsXML(documentList, DocumentTypes.SI, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the specified sales invoices and credit notes.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of sales invoice numbers you want to retrieve and credit notes.</param>
		/// <returns>The sales invoices and credit notes xml string.</returns>
		public string GetSalesInvoices(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				List<NorreLio.Integration.AR.Document> invalidDocuments = null;
				List<NorreLio.Integration.AR.Document> documentList = this.MapSalesDocuments(xmlString, DocumentTypes.SI, out invalidDocuments);
				// This overload takes no customer argument. Which invoices come back depends only
				// on the document numbers listed in the request.
				documentList = new Documents().GetSalesInvoicesOrCreditNotes(connection, documentList);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				if (this.BuildSalesDocumentsXML(documentList, DocumentTypes.SI, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Retrieve the sales credit notes based on the date range.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="dateFrom">Date from.</param>
		/// <param name="dateTo">Date to.</param>
		/// <returns>The sales credit notes xml string.</returns>
		private string GetSalesCreditNotes(string settingName, DateTime dateFrom, DateTime dateTo)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Sales Invoices cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// Passes the CN type with an empty customer string. What an empty customer selects
				// is decided inside GetSalesInvoicesOrCreditNotes.
				List<NorreLio.Integration.AR.Document> documentList = new Documents().GetSalesInvoicesOrCreditNotes(connection, DocumentTypes.CN, dateFrom, dateTo,"");

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documentEnquiries total={0}{1}{0}>", Convert.ToChar(34), documentList.Count);
				string documentsString = string.Empty;
				// With CN the builder writes everything it writes for SI, and adds
				// creditNoteReasonCode after statusCode.
				if (this.BuildSalesDocumentsXML(documentList, DocumentTypes.CN, out documentsString))
				{
					resultXmlString += documentsString;
				}
				resultXmlString += "</documentEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get customer categories.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The customer categories xml string.</returns>
		public string GetCustomerCategories(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Customer Categories cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Customer Categories cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// The AR Categories class is named in full here. The inventory enquiries below use
				// the unqualified Categories and Category names.
				List<NorreLio.Integration.AR.Category> customerCategoryList = NorreLio.Integration.AR.Categories.GetAllItems(ref connection, ref transaction);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><customerCategoryEnquiries total={0}{1}{0}>", Convert.ToChar(34), customerCategoryList.Count);
				string customerCategoriesString = string.Empty;
				if (this.BuildCustomerCategoriesXML(customerCategoryList, out customerCategoriesString))
				{
					resultXmlString += customerCategoriesString;
				}
				resultXmlString += "</customerCategoryEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get inventory categories.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The inventory categories xml string.</returns>
		public string GetInventoryCategories(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Categories cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Categories cannot be retrieved through the API for Zaltetro Accounting Business.");
				}

				// Every inventory category is returned. This enquiry takes no request XML, so
				// there is nothing to parse and no mapper can throw.
				List<Category> inventoryCategoryList = Categories.GetAllItems(ref connection, ref transaction);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryCategoryEnquiries total={0}{1}{0}>", Convert.ToChar(34), inventoryCategoryList.Count);
				string inventoryCategoriesString = string.Empty;
				if (this.BuildInventoryCategoriesXML(inventoryCategoryList, out inventoryCategoriesString))
				{
					resultXmlString += inventoryCategoriesString;
				}
				resultXmlString += "</inventoryCategoryEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get webstore categories.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The webstore categories xml string.</returns>
		public string GetWebstoreCategories(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Webstore Categories cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Webstore Categories cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				else if (Common.Edition == DatabaseEdition.ENT && Common.Release == Release.GoldMaster)
				{
					throw new InvalidUserOperationException("Webstore Categories cannot be retrieved through the API for Zaltetro Manufacturing & Accounting Enterprise Update 1.");
				}

				// Reached only when the edition is neither IND nor BUS. For ENT, it is reached
				// only when the release is not GoldMaster, since that combination is refused just
				// above.
				List<Category> inventoryCategoryList = Categories.GetWebstoreItems(ref connection, ref transaction);

				// Webstore categories use the same inventoryCategoryEnquiries root and the same
				// inventoryCategory elements as GetInventoryCategories. The two results can only
				// be told apart by which method produced them.
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryCategoryEnquiries total={0}{1}{0}>", Convert.ToChar(34), inventoryCategoryList.Count);
				string inventoryCategoriesString = string.Empty;
				if (this.BuildInventoryCategoriesXML(inventoryCategoryList, out inventoryCategoriesString))
				{
					resultXmlString += inventoryCategoriesString;
				}
				resultXmlString += "</inventoryCategoryEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get inventory locations.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="defaultOnly">If true the list is limited to only the default item; otherwise the function returns all items.</param>
		/// <returns>The locations xml string.</returns>
		public string GetInventoryLocations(string settingName, bool defaultOnly)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Locations cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Locations cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				List<Location> locationsList = new List<Location>();
				// defaultOnly returns just the default location, still wrapped as a list.
				if (!defaultOnly)
				{
					// Without defaultOnly every location is read. Each one carries its isDefault
					// flag in the output, so a caller can still find the default within the full
					// list.
					locationsList = Locations.GetAllLocations(ref connection, ref transaction);
				}
				else
				{
					locationsList = Locations.GetDefaultLocation(ref connection, ref transaction);
				}
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryLocationEnquiries total={0}{1}{0}>", Convert.ToChar(34), locationsList.Count);
				string inventoryLocationsXML = string.Empty;
				if (this.BuildInventoryLocationXML(locationsList, out inventoryLocationsXML))
				{
					resultXmlString += inventoryLocationsXML;
				}
				resultXmlString += "</inventoryLocationEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get the specified inventory items or all the inventory items.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The inventory items xml string.</returns>
		public string GetInventoryItems(string settingName)
		{
			return this.GetInventoryItems(settingName, string.Empty);
		}
		/// <summary>
		/// Get the specified inventory items or all the inventory items.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of item numbers you want to retrieve.</param>
		/// <returns>The inventory items xml string.</returns>
		public string GetInventoryItems(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Items cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Items cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				xmlString = Common.ReplaceUnwantedCharacters(xmlString);
				List<InventoryItem> inventoryItemList = new List<InventoryItem>();
				if (xmlString.Length == 0)
				{
					// An empty request reads every item. The whole set is written to a single temp
					// file and returned as one string, with the placeholder counts filled in
					// afterwards.
					inventoryItemList = InventoryItems.GetAllItems(ref connection, ref transaction);
				}
				else
				{
					// MapInventoryItems fetches each part number separately. The list keeps the
					// request's order and holds an item twice if the request names its part number
					// twice. Each copy then counts again in the items or services total.
					inventoryItemList = this.MapInventoryItems(xmlString);
				}

				// Unlike the other enquiries, no header is built here. BuildInventoryItemsXML
				// writes the declaration and the inventoryItemsEnquiries root itself. If it fails,
				// the result stays empty.
				string inventoryItemsXML = string.Empty;
				if (this.BuildInventoryItemsXML(inventoryItemList, out inventoryItemsXML))
				{
					resultXmlString += inventoryItemsXML;
				}
				// Every type other than ITEM counts as a service, so any new item type lands in
				// the services total.
				int inventoryItemCount = 0;
				int serviceItemCount = 0;
				foreach(InventoryItem item in inventoryItemList)
				{
					if (item.Type == ItemTypes.ITEM)
					{
						inventoryItemCount++;
					}
					else
					{
						serviceItemCount++;
					}
				}
				// Fill the count placeholders written by BuildInventoryItemsXML. For example, 3
				// ITEM entries and 2 others give items="3" and services="2". Each Replace call
				// changes every occurrence of its placeholder anywhere in the string.
				resultXmlString = resultXmlString.Replace("itemCount", inventoryItemCount.ToString());
				resultXmlString = resultXmlString.Replace("serviceCount", serviceItemCount.ToString());
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get the specified inventory items or all the inventory items using categories.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of categories you want to retrieve.</param>
		/// <returns>The inventory items xml string.</returns>
		public string GetInventoryItemsByCategories(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Items by Categories cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Items by Categories cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				xmlString = Common.ReplaceUnwantedCharacters(xmlString);
				// This enquiry has no empty-request branch. A cleaned string of length zero
				// reaches LoadXml inside MapInventoryCategories, which throws because the text has
				// no root element.
				List<Category> inventoryCategories = this.MapInventoryCategories(xmlString);
				List<InventoryItem> inventoryItemList = new List<InventoryItem>();
				// With no categories mapped, the lookup is skipped and an empty item list is
				// written.
				if (inventoryCategories.Count > 0)
				{
					inventoryItemList = InventoryItems.GetItemsByCategories(inventoryCategories, ref connection, ref transaction);
				}

				string inventoryItemsXML = string.Empty;
				// When no categories were mapped, the builder still runs on the empty list. The
				// result is an inventoryItemsEnquiries root with items="0" and services="0" and no
				// inventoryItem children.
				if (this.BuildInventoryItemsXML(inventoryItemList, out inventoryItemsXML))
				{
					resultXmlString += inventoryItemsXML;
				}
				int inventoryItemCount = 0;
				int serviceItemCount = 0;
				foreach (InventoryItem item in inventoryItemList)
				{
					if (item.Type == ItemTypes.ITEM)
					{
						inventoryItemCount++;
					}
					else
					{
						serviceItemCount++;
					}
				}
				resultXmlString = resultXmlString.Replace("itemCount", inventoryItemCount.ToString());
				resultXmlString = resultXmlString.Replace("serviceCount", serviceItemCount.ToString());
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get the webstore inventory items.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The webstore inventory items xml string.</returns>
		public string GetWebstoreItems(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Webstore Items cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Webstore Items cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				else if (Common.Edition == DatabaseEdition.ENT && Common.Release == Release.GoldMaster)
				{
					throw new InvalidUserOperationException("Webstore Items cannot be retrieved through the API for Zaltetro Manufacturing & Accounting Enterprise Update 1.");
				}

				// Every webstore item is read; there is no request filter here. The extra ENT and
				// GoldMaster refusal is the same one the webstore categories enquiry applies.
				List<InventoryItem> inventoryItemList = InventoryItems.GetWebstoreItems(ref connection, ref transaction);

				string inventoryItemsXML = string.Empty;
				if (this.BuildInventoryItemsXML(inventoryItemList, out inventoryItemsXML))
				{
					resultXmlString += inventoryItemsXML;
				}
				int inventoryItemCount = 0;
				int serviceItemCount = 0;
				foreach (InventoryItem item in inventoryItemList)
				{
					if (item.Type == ItemTypes.ITEM)
					{
						inventoryItemCount++;
					}
					else
					{
						serviceItemCount++;
					}
				}
				resultXmlString = resultXmlString.Replace("itemCount", inventoryItemCount.ToString());
				resultXmlString = resultXmlString.Replace("serviceCount", serviceItemCount.ToString());
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get the webstore inventory items using categories.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of categories you want to retrieve.</param>
		/// <returns>The webstore inventory items xml string.</returns>
		public string GetWebstoreItemsByCategories(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Webstore Items by Categories cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Webstore Items by Categories cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				else if (Common.Edition == DatabaseEdition.ENT && Common.Release == Release.GoldMaster)
				{
					throw new InvalidUserOperationException("Webstore Items by Categories cannot be retrieved through the API for Zaltetro Manufacturing & Accounting Enterprise Update 1.");
				}
				xmlString = Common.ReplaceUnwantedCharacters(xmlString);
				List<Category> inventoryCategories = this.MapInventoryCategories(xmlString);
				List<InventoryItem> inventoryItemList = new List<InventoryItem>();
				if (inventoryCategories.Count > 0)
				{
					// Uses the webstore variant of the lookup by category. The categories
					// themselves come from the same MapInventoryCategories as the non-webstore
					// enquiry, so the same required-name and 20-character rules apply.
					inventoryItemList = InventoryItems.GetWebstoreItemsByCategories(inventoryCategories, ref connection, ref transaction);
				}

				string inventoryItemsXML = string.Empty;
				if (this.BuildInventoryItemsXML(inventoryItemList, out inventoryItemsXML))
				{
					resultXmlString += inventoryItemsXML;
				}
				int inventoryItemCount = 0;
				int serviceItemCount = 0;
				foreach (InventoryItem item in inventoryItemList)
				{
					if (item.Type == ItemTypes.ITEM)
					{
						inventoryItemCount++;
					}
					else
					{
						serviceItemCount++;
					}
				}
				resultXmlString = resultXmlString.Replace("itemCount", inventoryItemCount.ToString());
				resultXmlString = resultXmlString.Replace("serviceCount", serviceItemCount.ToString());
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get all the inventory adjustments.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The inventory adjustments xml string.</returns>
		public string GetInventoryAdjustments(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Adjustments cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Adjustments cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				// This overload always returns every adjustment and never parses a request. Unlike
				// the two-argument overload, it cannot throw from LoadXml.
				List<NorreLio.Integration.Inv.Adjustment> inventoryAdjustmentList = Adjustments.GetAllItems(ref connection, ref transaction);

				// The root and the element shape are the same as in the two-argument overload.
				// Both ways of asking for adjustments give output that can be read by the same
				// code.
				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryAdjustmentsEnquiries total={0}{1}{0}>", Convert.ToChar(34), inventoryAdjustmentList.Count);
				string inventoryAdjustmentsString = string.Empty;
				if (this.BuildInventoryAdjustmentsXML(inventoryAdjustmentList, out inventoryAdjustmentsString))
				{
					resultXmlString += inventoryAdjustmentsString;
				}
				resultXmlString += "</inventoryAdjustmentsEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get the specified inventory adjustments or all the inventory adjustments.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <param name="xmlString">The xml string that contains the list of document numbers you want to retrieve.</param>
		/// <returns>The inventory adjustments xml string.</returns>
		public string GetInventoryAdjustments(string settingName, string xmlString)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Inventory Adjustments cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Inventory Adjustments cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				List<NorreLio.Integration.Inv.Adjustment> inventoryAdjustmentList = new List<Adjustment>();
				// Unlike the vendor, customer and item enquiries, this input is not cleaned first,
				// and a null xmlString throws here.
				if (xmlString.Length == 0)
				{
					inventoryAdjustmentList = Adjustments.GetAllItems(ref connection, ref transaction);
				}
				else
				{
					// Each docNumber element is fetched with Adjustments.GetDetails in request
					// order. An empty docNumber throws "Document Number is required." and stops
					// the whole enquiry.
					inventoryAdjustmentList = this.MapInventoryAjustments(xmlString);
				}

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryAdjustmentsEnquiries total={0}{1}{0}>", Convert.ToChar(34), inventoryAdjustmentList.Count);
				string inventoryAdjustmentsString = string.Empty;
				if (this.BuildInventoryAdjustmentsXML(inventoryAdjustmentList, out inventoryAdjustmentsString))
				{
					resultXmlString += inventoryAdjustmentsString;
				}
				resultXmlString += "</inventoryAdjustmentsEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Get all the tender types.
		/// </summary>
		/// <param name="settingName">The setting name to use to locate the database.</param>
		/// <returns>The tender types xml string.</returns>
		public string GetTenderTypes(string settingName)
		{
			Common.SettingName = settingName;
			string resultXmlString = string.Empty;
			try
			{
				if (!Common.CheckAPILicensing(out resultXmlString))
				{
					return resultXmlString;
				}
				connection = Common.GetSqlConnection();
				if (!Common.CheckAPICompatibility(connection, out resultXmlString))
				{
					return resultXmlString;
				}
				if (Common.Edition == DatabaseEdition.IND)
				{
					throw new InvalidUserOperationException("Tender Types cannot be retrieved through the API for Zaltetro Accounting Individual.");
				}
				else if (Common.Edition == DatabaseEdition.BUS)
				{
					throw new InvalidUserOperationException("Tender Types cannot be retrieved through the API for Zaltetro Accounting Business.");
				}
				// Tender types are read in full. The builder turns each one's zero-based Index
				// into the one-based displayOrder it writes.
				List<TenderType> tenderTypeList = TenderTypes.GetAllItems(ref connection, ref transaction);

				resultXmlString = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><tenderTypesEnquiries total={0}{1}{0}>", Convert.ToChar(34), tenderTypeList.Count);
				string tenderTypesString = string.Empty;
				if (this.BuildTenderTypesXML(tenderTypeList, out tenderTypesString))
				{
					resultXmlString += tenderTypesString;
				}
				resultXmlString += "</tenderTypesEnquiries>";
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return resultXmlString;
		}
		/// <summary>
		/// Read and validate all the vendors listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <returns>List that contains all the vendors.</returns>
		private List<Vendor> MapVendors(string xmlString)
		{
			// vendorList is replaced by the search result at the end of the inner try. A request
			// with no vendor elements still runs SearchVendors, with an empty criteria list.
			List<Vendor> vendorList = new List<Vendor>();
			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				// Matching is exact and case-sensitive. <Vendor> elements are ignored completely
				// and contribute no search criteria, while their lowercase child names would
				// otherwise have been accepted.
				XmlNodeList vendorXmlNodeList = xmlDoc.GetElementsByTagName("vendor");
				Vendor vendor = null;
				try
				{
					List<Vendor> vendors = new List<Vendor>();
					foreach (XmlNode vendorXmlNode in vendorXmlNodeList)
					{
						// Each vendor element starts from a new Vendor. Fields missing from one
						// element never carry over from the element read before it.
						vendor = new Vendor();

						for (int i = 0; i < vendorXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = vendorXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "number":
									// Lengths are measured on the raw InnerText with no trimming.
									// Surrounding spaces or line breaks inside an element
									// therefore count toward the 50-character limit.
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for vendor number is 50.");
									}
									vendor.Number = nestedXmlNode.InnerText;
									break;
								case "name":
									if (nestedXmlNode.InnerText.Length > 200)
									{
										throw new InvalidUserOperationException("The max length for vendor name is 200.");
									}
									vendor.Name = nestedXmlNode.InnerText;
									break;
								case "contactname":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for contact name is 100.");
									}
									vendor.Contact = nestedXmlNode.InnerText;
									break;
								case "street1":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for street 1 is 100.");
									}
									vendor.Street1 = nestedXmlNode.InnerText;
									break;
								case "street2":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for street 2 is 100.");
									}
									vendor.Street2 = nestedXmlNode.InnerText;
									break;
								case "city":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for city is 50.");
									}
									vendor.City = nestedXmlNode.InnerText;
									break;
								case "province":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for province is 50.");
									}
									vendor.Province = nestedXmlNode.InnerText;
									break;
								case "postal":
									// The limits differ from field to field: postal code 20,
									// country code 10, currency code 3, and name 200. Every test
									// is strictly greater than, so a value exactly at its limit
									// passes.
									if (nestedXmlNode.InnerText.Length > 20)
									{
										throw new InvalidUserOperationException("The max length for postal code is 20.");
									}
									vendor.Postal = nestedXmlNode.InnerText;
									break;
								case "countrycode":
									if (nestedXmlNode.InnerText.Length > 10)
									{
										throw new InvalidUserOperationException("The max length for country code is 10.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										// Country, term, category and currency are looked up only
										// when a value is given. An empty element leaves the field
										// at its default.
										vendor.CountryCode = Countries.CheckIfCountryCodeExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "phone":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for phone number is 50.");
									}
									vendor.PhoneNumber = nestedXmlNode.InnerText;
									break;
								case "cell":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for cell number is 50.");
									}
									vendor.CellNumber = nestedXmlNode.InnerText;
									break;
								case "fax":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for fax number is 50.");
									}
									vendor.FaxNumber = nestedXmlNode.InnerText;
									break;
								case "email":
									if (nestedXmlNode.InnerText.Length > 250)
									{
										throw new InvalidUserOperationException("The max length for email is 250.");
									}
									vendor.EmailMain = nestedXmlNode.InnerText;
									break;
								case "vat":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for VAT number is 50.");
									}
									vendor.VATNumber = nestedXmlNode.InnerText;
									break;
								case "ck":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for CK number is 50.");
									}
									vendor.CKNumber = nestedXmlNode.InnerText;
									break;
								case "term":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for term is 50.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										// Vendor terms are looked up with Module.AP.
										vendor.Term = Terms.GetDetails(Module.AP, nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "category":
									// The category limit of 20 is lower than the 50 allowed for
									// term. Both skip their lookup for empty text, which leaves
									// the field null until the defaulting after the loop.
									if (nestedXmlNode.InnerText.Length > 20)
									{
										throw new InvalidUserOperationException("The max length for category is 20.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										vendor.Category = NorreLio.Integration.AP.Categories.CheckIfCategoryExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "currencycode":
									if (nestedXmlNode.InnerText.Length > 3)
									{
										throw new InvalidUserOperationException("The max length for currency code is 3.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										vendor.CurrencyCode = Currencies.CheckIfCurrencyExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "field01":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 1 is 100.");
									}
									vendor.Field01 = nestedXmlNode.InnerText;
									break;
								case "field02":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 2 is 100.");
									}
									vendor.Field02 = nestedXmlNode.InnerText;
									break;
								case "field03":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 3 is 100.");
									}
									vendor.Field03 = nestedXmlNode.InnerText;
									break;
								case "field04":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 4 is 100.");
									}
									vendor.Field04 = nestedXmlNode.InnerText;
									break;
								case "field05":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 5 is 100.");
									}
									vendor.Field05 = nestedXmlNode.InnerText;
									break;
								case "field06":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 6 is 100.");
									}
									vendor.Field06 = nestedXmlNode.InnerText;
									break;
								case "field07":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 7 is 100.");
									}
									vendor.Field07 = nestedXmlNode.InnerText;
									break;
								case "field08":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 8 is 100.");
									}
									vendor.Field08 = nestedXmlNode.InnerText;
									break;
								case "field09":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 9 is 100.");
									}
									vendor.Field09 = nestedXmlNode.InnerText;
									break;
								case "field10":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 10 is 100.");
									}
									vendor.Field10 = nestedXmlNode.InnerText;
									break;
								case "field11":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 11 is 100.");
									}
									vendor.Field11 = nestedXmlNode.InnerText;
									break;
								case "field12":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 12 is 100.");
									}
									vendor.Field12 = nestedXmlNode.InnerText;
									break;
								case "invoiceworkflownew":
									// The true argument to GetBooleanValue is passed through for
									// each workflow flag. How it is used is decided inside Common.
									vendor.InvoiceWorkflowNew = Common.GetBooleanValue(nestedXmlNode.InnerText, true);
									break;
								case "invoiceworkflowgrv":
									vendor.InvWorkflowGRV = Common.GetBooleanValue(nestedXmlNode.InnerText, true);
									break;
								case "invoiceworkflowpo":
									vendor.InvWorkflowPO = Common.GetBooleanValue(nestedXmlNode.InnerText, true);
									break;
							}
						}
						// Default the Term and Category to empty objects so the XML builder can
						// read their Name without a null check.
						if (vendor.Term == null)
						{
							vendor.Term = new Term();
						}
						if (vendor.Category == null)
						{
							vendor.Category = new NorreLio.Integration.AP.Category();
						}
						vendors.Add(vendor);
					}
					// Only the vendors found by SearchVendors are returned. The parsed list is
					// used as search criteria, not as the output.
					vendorList = Vendors.SearchVendors(vendors, ref connection, ref transaction);
				}
				catch (Exception exception)
				{
					vendor.ErrorMessage = exception.Message;
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return vendorList;
		}
		/// <summary>
		/// Build vendors xml.
		/// </summary>
		/// <param name="vendors">List of vendors.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildVendorsXML(List<Vendor> vendors, out string xmlString)
		{
			// result becomes true only after the writer closes without error, and the catch always
			// rethrows. Any normal return therefore carries true, even for an empty list, which
			// produces an empty string.
			bool result = false;
			string resultXml = string.Empty;
			// tempFilePath starts empty so the finally block can test it even if the failure came
			// before the path was built. File.Exists returns false for an empty path, so nothing
			// is deleted in that case.
			string tempFilePath = string.Empty;
			// Declared outside the try so the finally block can close it. It stays null if the
			// failure happens before the writer is created, for example when the directory cannot
			// be made.
			XmlTextWriter textWriter = null;
			try
			{
				// The folder sits under the machine-wide application data folder and is created on
				// first use. Directory.CreateDirectory also creates any missing parent folders.
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				// The file name carries the current second and a new Guid, so calls made at once each
				// write their own file. The file is read back and then deleted in finally, so nothing
				// stays on disk after a call.
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_VEND_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				// The XmlTextWriter writes no root element and no declaration. The caller wraps
				// these fragments in its own header and closing tag.
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (Vendor vendor in vendors)
				{
					// The output uses its own casing, such as VAT and contactName. MapVendors
					// lowercases child names before matching them, so these same names are also
					// recognised as request input.
					textWriter.WriteStartElement("vendor");
					textWriter.WriteStartElement("number");
					textWriter.WriteValue(vendor.Number);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(vendor.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("street1");
					textWriter.WriteValue(vendor.Street1);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("street2");
					textWriter.WriteValue(vendor.Street2);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("city");
					textWriter.WriteValue(vendor.City);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("province");
					textWriter.WriteValue(vendor.Province);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("postal");
					textWriter.WriteValue(vendor.Postal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("phone");
					textWriter.WriteValue(vendor.PhoneNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("cell");
					textWriter.WriteValue(vendor.CellNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("fax");
					textWriter.WriteValue(vendor.FaxNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("email");
					textWriter.WriteValue(vendor.EmailMain);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("VAT");
					textWriter.WriteValue(vendor.VATNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("ck");
					textWriter.WriteValue(vendor.CKNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("delMethod");
					textWriter.WriteValue(vendor.DeliveryMethod.ToString());
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("contactName");
					textWriter.WriteValue(vendor.Contact);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field01");
					textWriter.WriteValue(vendor.Field01);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field02");
					textWriter.WriteValue(vendor.Field02);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field03");
					textWriter.WriteValue(vendor.Field03);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field04");
					textWriter.WriteValue(vendor.Field04);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field05");
					textWriter.WriteValue(vendor.Field05);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field06");
					textWriter.WriteValue(vendor.Field06);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field07");
					textWriter.WriteValue(vendor.Field07);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field08");
					textWriter.WriteValue(vendor.Field08);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field09");
					textWriter.WriteValue(vendor.Field09);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field10");
					textWriter.WriteValue(vendor.Field10);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field11");
					textWriter.WriteValue(vendor.Field11);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field12");
					textWriter.WriteValue(vendor.Field12);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("notes");
					textWriter.WriteValue(vendor.Notes);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("term");
					// This needs Term and Category to be set. MapVendors fills both with empty
					// objects when the input omits them.
					textWriter.WriteValue(vendor.Term.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("department");
					textWriter.WriteValue(vendor.Department);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("currencyCode");
					textWriter.WriteValue(vendor.CurrencyCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("category");
					textWriter.WriteValue(vendor.Category.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("countryCode");
					textWriter.WriteValue(vendor.CountryCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("tradeDiscountPerc");
					textWriter.WriteValue(vendor.TradeDiscount);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("updated");
					// Where a property is not a string, XmlTextWriter.WriteValue writes it in XML
					// schema form. For example, a bool becomes lowercase true and a DateTime an
					// ISO 8601 value, whatever the current culture.
					textWriter.WriteValue(vendor.Updated);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("invoiceWorkflowNew");
					textWriter.WriteValue(vendor.InvoiceWorkflowNew);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("invoiceWorkflowGRV");
					textWriter.WriteValue(vendor.InvWorkflowGRV);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("invoiceWorkflowPO");
					textWriter.WriteValue(vendor.InvWorkflowPO);
					textWriter.WriteEndElement();
					// These extra elements only appear for the Update_2 release. buyerName also
					// needs database version 1319 or later, so consumers must treat them as
					// optional.
					if (Common.Release == Release.Update_2)
					{
						textWriter.WriteStartElement("withHoldTax");
						textWriter.WriteValue(vendor.WithHoldingTax);
						textWriter.WriteEndElement();
						if (Common.DatabaseVersion >= 1319)
						{
							textWriter.WriteStartElement("buyerName");
							textWriter.WriteValue(vendor.BuyerName);
							textWriter.WriteEndElement();
						}
					}
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				// The writer must be closed before the file is read back, or the buffered tail of
				// the XML would be missing.
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				// Any failure clears the result and is rethrown, including one from a property
				// read such as vendor.Term.Name. The finally block then runs, so the partly
				// written file is closed and removed before the exception reaches GetVendors.
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				// Runs on success and on failure, so a half-written file is also closed and removed.
				if (textWriter != null)
				{
					// Closing here releases the file handle when an exception left the writer
					// open, so the Delete below can remove the file. On success the try block has
					// already closed it.
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			// The out value is assigned only on the normal path. When the catch rethrows, the
			// method exits before this point and the caller sees only the exception.
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Build documents xml.
		/// </summary>
		/// <param name="documents">List of documents.</param>
		/// <param name="documentType">The document type.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildPurchaseDocumentsXML(List<NorreLio.Integration.AP.Document> documents, DocumentTypes documentType, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				// The document type is part of the file name, so the purchase and sales builders
				// write to different files for each type.
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_{1}_{2}_{3}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), documentType.ToString(), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (NorreLio.Integration.AP.Document document in documents)
				{
					// Names such as docNo, docDate, reqDate and vendNumber lowercase to the names
					// MapPurchaseDocuments reads. Those elements in this output are recognised
					// again if the text is sent back as a request.
					textWriter.WriteStartElement("document");
					textWriter.WriteStartElement("docNo");
					textWriter.WriteValue(document.DocumentNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("systemDate");
					// The three dates go through WriteValue, so they come out in XML schema
					// date-time form. This differs from the culture-dependent short dates used for
					// the customer credit expiry and the adjustment journal date.
					textWriter.WriteValue(document.SystemDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("docDate");
					textWriter.WriteValue(document.DocumentDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("reqDate");
					textWriter.WriteValue(document.RequiredDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("userName");
					textWriter.WriteValue(document.UserName);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vendNumber");
					// Vendor must be set on every document, because its Number and Name are read
					// without a null check. Term and the department value are read the same way
					// further down.
					textWriter.WriteValue(document.Vendor.Number);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vendName");
					textWriter.WriteValue(document.Vendor.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("shipTo");
					textWriter.WriteValue(document.ShipTo);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("reference");
					textWriter.WriteValue(document.Reference);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("subTotal");
					textWriter.WriteValue(document.SubTotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vat");
					textWriter.WriteValue(document.VAT);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("total");
					textWriter.WriteValue(document.Total);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("notes");
					textWriter.WriteValue(document.Notes);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("printed");
					textWriter.WriteValue(document.IsPrinted);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("emailed");
					textWriter.WriteValue(document.IsEmailed);
					textWriter.WriteEndElement();
					// Tender type and account number are written only for invoices and debit
					// notes. The account number is left out when the tender is on account.
					if (documentType == DocumentTypes.PI || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("tenderType");
						// For PI and DN, TenderType must be non-null, since its Name and IsAccount
						// are read from it directly. For other types it is never touched.
						textWriter.WriteValue(document.TenderType.Name);
						textWriter.WriteEndElement();
						if (!document.TenderType.IsAccount)
						{
							textWriter.WriteStartElement("accountNumber");
							textWriter.WriteValue(document.TenderType.AccountNumber);
							textWriter.WriteEndElement();
						}
					}
					textWriter.WriteStartElement("additionalInfo");
					textWriter.WriteValue(document.AdditionalInfo);
					textWriter.WriteEndElement();
					if (documentType == DocumentTypes.PI || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("reserved");
						textWriter.WriteValue(document.IsReserved);
						textWriter.WriteEndElement();
					}
					textWriter.WriteStartElement("currencyCode");
					textWriter.WriteValue(document.CurrencyCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("isForeign");
					textWriter.WriteValue(document.IsForeign);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("subTotalF");
					textWriter.WriteValue(document.SubTotalF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vatF");
					textWriter.WriteValue(document.VATF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("totalF");
					textWriter.WriteValue(document.TotalF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("exchangeRate");
					textWriter.WriteValue(document.ExchangeRate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("terms");
					textWriter.WriteValue(document.Term.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("department");
					// A database lookup is made for each document while it is written, using the
					// thread's connection.
					textWriter.WriteValue(Departments.GetDepartmentName(document.Department, ref connection, ref transaction));
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field01");
					textWriter.WriteValue(document.Field01);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field02");
					textWriter.WriteValue(document.Field02);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field03");
					textWriter.WriteValue(document.Field03);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field04");
					textWriter.WriteValue(document.Field04);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field05");
					textWriter.WriteValue(document.Field05);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field06");
					textWriter.WriteValue(document.Field06);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field07");
					textWriter.WriteValue(document.Field07);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field08");
					textWriter.WriteValue(document.Field08);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field09");
					textWriter.WriteValue(document.Field09);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field10");
					textWriter.WriteValue(document.Field10);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field11");
					textWriter.WriteValue(document.Field11);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field12");
					textWriter.WriteValue(document.Field12);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedSubTotal");
					textWriter.WriteValue(document.FormattedSubtotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedVAT");
					textWriter.WriteValue(document.FormattedVAT);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedTotal");
					textWriter.WriteValue(document.FormattedTotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountPerc");
					textWriter.WriteValue(document.DiscountPerc);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountAmt");
					textWriter.WriteValue(document.DiscountAmt);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountAmtF");
					textWriter.WriteValue(document.DiscountAmtF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedDiscount");
					textWriter.WriteValue(document.FormattedDiscountAmt);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("freehandQuoteDocNumber");
					// ConvertingDocNumber is written here as freehandQuoteDocNumber. In the sales
					// builder the same property is also written as salesOrderNumber for SI, CN and
					// DN.
					textWriter.WriteValue(document.ConvertingDocNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("statusCode");
					textWriter.WriteValue(document.Status);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("bookmarked");
					textWriter.WriteValue(document.IsBookmark);
					textWriter.WriteEndElement();
					// The revision number appears only on purchase orders.
					if (documentType == DocumentTypes.PO)
					{
						textWriter.WriteStartElement("revisionNumber");
						textWriter.WriteValue(document.RevisionNumber);
						textWriter.WriteEndElement();
					}
					// The lines wrapper is always written. A document with no lines still carries
					// an empty lines element, so a consumer can rely on it being present.
					textWriter.WriteStartElement("lines");
					foreach (NorreLio.Integration.AR.DocumentLine line in document.Lines)
					{
						textWriter.WriteStartElement("line");
						textWriter.WriteStartElement("lineNo");
						textWriter.WriteValue(line.LineNumber);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("partNumber");
						// Part must be set on every line, because Number, Description and Type are
						// all read from it.
						textWriter.WriteValue(line.Part.Number);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("partDesc");
						textWriter.WriteValue(line.Part.Description);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("location");
						textWriter.WriteValue(line.Location);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("quantity");
						textWriter.WriteValue(line.Quantity);
						textWriter.WriteEndElement();
						// Quantities remaining only make sense on quotes and orders, so they are
						// written only for those types.
						if (documentType == DocumentTypes.PQ || documentType == DocumentTypes.PO)
						{
							textWriter.WriteStartElement("quantityRemaining");
							textWriter.WriteValue(line.QuantityRemain);
							textWriter.WriteEndElement();
						}
						textWriter.WriteStartElement("unitOfMeasure");
						textWriter.WriteValue(line.UnitOfMeasure);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("type");
						// The part type is written as the ToString text of Part.Type, upper-cased.
						// Its spelling therefore follows the type's member names, with every
						// letter in capitals.
						textWriter.WriteValue(line.Part.Type.ToString().ToUpper());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceExcl");
						textWriter.WriteValue(line.UnitPriceExcl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalExcl");
						textWriter.WriteValue(line.LineTotalExcl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineVAT");
						textWriter.WriteValue(line.LineTaxAmt);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceIncl");
						textWriter.WriteValue(line.UnitPriceIncl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalIncl");
						textWriter.WriteValue(line.LineTotalIncl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("taxCode");
						textWriter.WriteValue(line.TaxCode);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceExclF");
						textWriter.WriteValue(line.UnitPriceExclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalExclF");
						textWriter.WriteValue(line.LineTotalExclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineVATF");
						textWriter.WriteValue(line.LineTaxAmtF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceInclF");
						textWriter.WriteValue(line.UnitPriceInclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalInclF");
						textWriter.WriteValue(line.LineTotalInclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField01");
						textWriter.WriteValue(line.InvField01);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField02");
						textWriter.WriteValue(line.InvField02);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField03");
						textWriter.WriteValue(line.InvField03);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField04");
						textWriter.WriteValue(line.InvField04);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField05");
						textWriter.WriteValue(line.InvField05);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField06");
						textWriter.WriteValue(line.InvField06);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField01");
						textWriter.WriteValue(line.LineField01);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField02");
						textWriter.WriteValue(line.LineField02);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField03");
						textWriter.WriteValue(line.LineField03);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField04");
						textWriter.WriteValue(line.LineField04);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField05");
						textWriter.WriteValue(line.LineField05);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField06");
						textWriter.WriteValue(line.LineField06);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField07");
						textWriter.WriteValue(line.LineField07);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField08");
						textWriter.WriteValue(line.LineField08);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField09");
						textWriter.WriteValue(line.LineField09);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField10");
						textWriter.WriteValue(line.LineField10);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField11");
						textWriter.WriteValue(line.LineField11);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField12");
						textWriter.WriteValue(line.LineField12);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountPerc");
						textWriter.WriteValue(line.LineDiscountPerc);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountAmt");
						textWriter.WriteValue(line.LineDiscountAmt);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountAmtF");
						textWriter.WriteValue(line.LineDiscountAmtF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("stockQuantity");
						textWriter.WriteValue(line.StockQuantity);
						textWriter.WriteEndElement();
						if (documentType == DocumentTypes.PQ || documentType == DocumentTypes.PO)
						{
							textWriter.WriteStartElement("stockQuantityRemaining");
							textWriter.WriteValue(line.StockQuantityRemaining);
							textWriter.WriteEndElement();
						}
						textWriter.WriteStartElement("stockUnitOfMeasure");
						textWriter.WriteValue(line.StockUnitOfMeasure);
						textWriter.WriteEndElement();
						if (documentType == DocumentTypes.PI || documentType == DocumentTypes.DN)
						{
							// Purchase lines receive standardCost and lastPPUnit only for PI and
							// DN. The sales builder writes the same pair and adds costOfGoodsSold.
							textWriter.WriteStartElement("standardCost");
							textWriter.WriteValue(line.StandardCost);
							textWriter.WriteEndElement();
							textWriter.WriteStartElement("lastPPUnit");
							textWriter.WriteValue(line.LastPPUnit);
							textWriter.WriteEndElement();
						}

						// From database version 1298, serials are grouped under binids/bin with a
						// bin code and quantity. Earlier versions write one flat lineSerialNumbers
						// block for each bin entry, with no bin code.
						if (Common.DatabaseVersion >= 1298)
						{
							textWriter.WriteStartElement("binids");
							// Each bin becomes one bin element with its code, its quantity and its
							// own lineSerialNumbers list, so serials stay grouped by bin. An empty
							// BinIds list still writes an empty binids element.
							for (int i = 0; i < line.BinIds.Count; i++)
							{
								textWriter.WriteStartElement("bin");
								textWriter.WriteStartElement("bincode");
								textWriter.WriteValue(line.BinIds[i].BinCode);
								textWriter.WriteEndElement();
								textWriter.WriteStartElement("quantity");
								textWriter.WriteValue(line.BinIds[i].Quantity);
								textWriter.WriteEndElement();
								//individual serials
								textWriter.WriteStartElement("lineSerialNumbers");
								// Each serial entry writes the same seven fields in the same order
								// in both version branches. Only the grouping around the entries
								// differs between database versions.
								foreach (NorreLio.Classes.clSerialNumber clspair in line.BinIds[i].SerialNumbers)
								{
									textWriter.WriteStartElement("lineSerialNumber");
									textWriter.WriteStartElement("serialNumber");
									textWriter.WriteValue(clspair.SerialNumber);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("quantity");
									textWriter.WriteValue(clspair.Quantity);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("unit");
									textWriter.WriteValue(clspair.Unit);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("id");
									textWriter.WriteValue(clspair.ID);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expires");
									textWriter.WriteValue(clspair.ExpiryDateExists);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expiryDate");
									textWriter.WriteValue(clspair.ExpiryDate);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("serialLotType");
									textWriter.WriteValue(clspair.SerialLotType);
									textWriter.WriteEndElement();
									textWriter.WriteEndElement();
								}
								textWriter.WriteEndElement();
								textWriter.WriteEndElement();
							}
							textWriter.WriteEndElement();
						}
						else
						{
							// Below version 1298 there is no binids wrapper. A line with two bins
							// gets two lineSerialNumbers elements side by side, and a line with no
							// bins gets none.
							for (int i = 0; i < line.BinIds.Count; i++)
							{
								textWriter.WriteStartElement("lineSerialNumbers");
								foreach (NorreLio.Classes.clSerialNumber clspair in line.BinIds[i].SerialNumbers)
								{
									textWriter.WriteStartElement("lineSerialNumber");
									textWriter.WriteStartElement("serialNumber");
									textWriter.WriteValue(clspair.SerialNumber);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("quantity");
									textWriter.WriteValue(clspair.Quantity);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("unit");
									textWriter.WriteValue(clspair.Unit);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("id");
									textWriter.WriteValue(clspair.ID);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expires");
									textWriter.WriteValue(clspair.ExpiryDateExists);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expiryDate");
									textWriter.WriteValue(clspair.ExpiryDate);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("serialLotType");
									textWriter.WriteValue(clspair.SerialLotType);
									textWriter.WriteEndElement();
									textWriter.WriteEndElement();
								}
								textWriter.WriteEndElement();
							}
						}
						textWriter.WriteEndElement();
					}
					// The first end closes lines and the second closes document. Both must stay
					// paired with their starts above, or the next document would be written inside
					// this one.
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}
				textWriter.Close();
				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Read and validate all the customers listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <returns>List that contains all the customers.</returns>
		private List<Customer> MapCustomers(string xmlString)
		{
			// As in MapVendors, the parsed customers only serve as search input. The returned list
			// is whatever Customers.SearchCustomers finds for them.
			List<Customer> customerList = new List<Customer>();
			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				// customer elements are found at any depth, with exact case. Each one starts a
				// fresh Customer, so no field leaks from one record into the next.
				XmlNodeList customerXmlNodeList = xmlDoc.GetElementsByTagName("customer");
				Customer customer = null;
				try
				{
					List<Customer> customers = new List<Customer>();
					foreach (XmlNode customerXmlNode in customerXmlNodeList)
					{
						customer = new Customer();
						for (int i = 0; i < customerXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = customerXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "number":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for customer number is 50.");
									}
									customer.Number = nestedXmlNode.InnerText;
									break;
								case "name":
									if (nestedXmlNode.InnerText.Length > 200)
									{
										throw new InvalidUserOperationException("The max length for customer name is 200.");
									}
									customer.Name = nestedXmlNode.InnerText;
									break;
								case "contactname":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for name is 100.");
									}
									customer.Contact = nestedXmlNode.InnerText;
									break;
								case "street1":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for street 1 is 100.");
									}
									customer.Street1 = nestedXmlNode.InnerText;
									break;
								case "street2":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for street 2 is 100.");
									}
									customer.Street2 = nestedXmlNode.InnerText;
									break;
								// Customers accept a suburb, which the vendor mapper does not
								// read. It shares the 50-character limit of city and province.
								case "suburb":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for suburb is 50.");
									}
									customer.Suburb = nestedXmlNode.InnerText;
									break;
								case "city":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for city is 50.");
									}
									customer.City = nestedXmlNode.InnerText;
									break;
								case "province":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for province is 50.");
									}
									customer.Province = nestedXmlNode.InnerText;
									break;
								case "postal":
									if (nestedXmlNode.InnerText.Length > 20)
									{
										throw new InvalidUserOperationException("The max length for postal code is 20.");
									}
									customer.Postal = nestedXmlNode.InnerText;
									break;
								case "countrycode":
									if (nestedXmlNode.InnerText.Length > 10)
									{
										throw new InvalidUserOperationException("The max length for country code is 10.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										customer.CountryCode = Countries.CheckIfCountryCodeExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "vat":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for VAT number is 50.");
									}
									customer.VATNumber = nestedXmlNode.InnerText;
									break;
								case "ck":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for CK number is 50.");
									}
									customer.CKNumber = nestedXmlNode.InnerText;
									break;
								case "phone":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for phone number is 50.");
									}
									customer.PhoneNumber = nestedXmlNode.InnerText;
									break;
								case "cell":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for cell number is 50.");
									}
									customer.CellNumber = nestedXmlNode.InnerText;
									break;
								case "fax":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for fax number is 50.");
									}
									customer.FaxNumber = nestedXmlNode.InnerText;
									break;
								case "email":
									if (nestedXmlNode.InnerText.Length > 250)
									{
										throw new InvalidUserOperationException("The max length for email is 250.");
									}
									customer.EmailMain = nestedXmlNode.InnerText;
									break;
								// The three email fields each allow 250 characters, five times the
								// 50 allowed for phone, cell and fax.
								case "emailinv":
									if (nestedXmlNode.InnerText.Length > 250)
									{
										throw new InvalidUserOperationException("The max length for email invoices is 250.");
									}
									customer.EmailInvoices = nestedXmlNode.InnerText;
									break;
								case "emailstat":
									if (nestedXmlNode.InnerText.Length > 250)
									{
										throw new InvalidUserOperationException("The max length for email statement is 250.");
									}
									customer.EmailStatements = nestedXmlNode.InnerText;
									break;
								case "term":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for term is 50.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										// Customer terms are looked up with Module.AR. Customer
										// and vendor term names are therefore resolved under
										// different modules, even when the text is the same.
										customer.Term = Terms.GetDetails(Module.AR, nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "category":
									if (nestedXmlNode.InnerText.Length > 20)
									{
										throw new InvalidUserOperationException("The max length for category is 20.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										customer.Category = NorreLio.Integration.AR.Categories.CheckIfCategoryExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "invoiceworkflownew":
									string invoiceWorkflowNew = nestedXmlNode.InnerText.Trim().ToLower();
									// Only "true", "y" or "1", after trimming and lowercasing,
									// count as true. Anything else, including an empty value, is
									// false.
									customer.InvoiceWorkflowNew = (invoiceWorkflowNew == "true" || invoiceWorkflowNew == "y" || invoiceWorkflowNew == "1");
									break;
								case "invoiceworkflowda":
									string invoiceWorkflowDA = nestedXmlNode.InnerText.Trim().ToLower();
									customer.InvoiceWorkflowDA = (invoiceWorkflowDA == "true" || invoiceWorkflowDA == "y" || invoiceWorkflowDA == "1");
									break;
								case "invoiceworkflowso":
									string invoiceWorkflowSO = nestedXmlNode.InnerText.Trim().ToLower();
									customer.InvoiceWorkflowSO = (invoiceWorkflowSO == "true" || invoiceWorkflowSO == "y" || invoiceWorkflowSO == "1");
									break;
								case "currencycode":
									if (nestedXmlNode.InnerText.Length > 3)
									{
										throw new InvalidUserOperationException("The max length for currency code is 3.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										customer.CurrencyCode = Currencies.CheckIfCurrencyExists(nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "field01":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 1 is 100.");
									}
									customer.Field01 = nestedXmlNode.InnerText;
									break;
								case "field02":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 2 is 100.");
									}
									customer.Field02 = nestedXmlNode.InnerText;
									break;
								case "field03":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 3 is 100.");
									}
									customer.Field03 = nestedXmlNode.InnerText;
									break;
								case "field04":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 4 is 100.");
									}
									customer.Field04 = nestedXmlNode.InnerText;
									break;
								case "field05":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 5 is 100.");
									}
									customer.Field05 = nestedXmlNode.InnerText;
									break;
								case "field06":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 6 is 100.");
									}
									customer.Field06 = nestedXmlNode.InnerText;
									break;
								case "field07":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 7 is 100.");
									}
									customer.Field07 = nestedXmlNode.InnerText;
									break;
								case "field08":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 8 is 100.");
									}
									customer.Field08 = nestedXmlNode.InnerText;
									break;
								case "field09":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 9 is 100.");
									}
									customer.Field09 = nestedXmlNode.InnerText;
									break;
								case "field10":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 10 is 100.");
									}
									customer.Field10 = nestedXmlNode.InnerText;
									break;
								case "field11":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 11 is 100.");
									}
									customer.Field11 = nestedXmlNode.InnerText;
									break;
								case "field12":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 12 is 100.");
									}
									customer.Field12 = nestedXmlNode.InnerText;
									break;
								case "salesname":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for sales name is 50.");
									}
									// An empty sales name gives an empty SalesPerson, so
									// BuildCustomersXML can read SalesName.
									if (nestedXmlNode.InnerText.Length > 0)
									{
										// The final true argument is passed to
										// SalesPersons.GetDetails here and again in the sales
										// document mapper. What it changes is decided inside
										// SalesPersons.
										customer.SalesPerson = NorreLio.Integration.AR.SalesPersons.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction, true);
									}
									else
									{
										customer.SalesPerson = new SalesPerson();
									}
									break;
							}
						}
						// Term and Category get empty objects when the request leaves them out, as
						// in MapVendors. SalesPerson is set only when a salesname element is
						// present, and is left as it is otherwise.
						if (customer.Term == null)
						{
							customer.Term = new Term();
						}
						if (customer.Category == null)
						{
							customer.Category = new NorreLio.Integration.AR.Category();
						}
						customers.Add(customer);
					}
					customerList = Customers.SearchCustomers(customers, ref connection, ref transaction);
				}
				catch (Exception exception)
				{
					customer.ErrorMessage = exception.Message;
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return customerList;
		}
		/// <summary>
		/// Build customers xml.
		/// </summary>
		/// <param name="customers">List of customers.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildCustomersXML(List<Customer> customers, out string xmlString)
		{
			// Customer output carries elements the vendor output lacks, such as suburb,
			// creditCtrl, creditLimit, pricelist, intRate, emailInv, emailStat, salesName and the
			// nested shipping locations.
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_CUST_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (Customer customer in customers)
				{
					textWriter.WriteStartElement("customer");
					textWriter.WriteStartElement("number");
					textWriter.WriteValue(customer.Number);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(customer.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("street1");
					textWriter.WriteValue(customer.Street1);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("street2");
					textWriter.WriteValue(customer.Street2);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("suburb");
					textWriter.WriteValue(customer.Suburb);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("city");
					textWriter.WriteValue(customer.City);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("province");
					textWriter.WriteValue(customer.Province);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("postal");
					textWriter.WriteValue(customer.Postal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("phone");
					textWriter.WriteValue(customer.PhoneNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("cell");
					textWriter.WriteValue(customer.CellNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("fax");
					textWriter.WriteValue(customer.FaxNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("email");
					textWriter.WriteValue(customer.EmailMain);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("VAT");
					textWriter.WriteValue(customer.VATNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("ck");
					textWriter.WriteValue(customer.CKNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("delMethod");
					textWriter.WriteValue(customer.DeliveryMethod.ToString());
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("creditCtrl");
					textWriter.WriteValue(customer.CreditControl);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("creditLimit");
					textWriter.WriteValue(customer.CreditLimit);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("contactName");
					textWriter.WriteValue(customer.Contact);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("contact2");
					textWriter.WriteValue(customer.Contact2);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field01");
					textWriter.WriteValue(customer.Field01);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field02");
					textWriter.WriteValue(customer.Field02);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field03");
					textWriter.WriteValue(customer.Field03);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field04");
					textWriter.WriteValue(customer.Field04);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field05");
					textWriter.WriteValue(customer.Field05);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field06");
					textWriter.WriteValue(customer.Field06);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field07");
					textWriter.WriteValue(customer.Field07);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field08");
					textWriter.WriteValue(customer.Field08);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field09");
					textWriter.WriteValue(customer.Field09);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field10");
					textWriter.WriteValue(customer.Field10);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field11");
					textWriter.WriteValue(customer.Field11);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field12");
					textWriter.WriteValue(customer.Field12);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("notes");
					textWriter.WriteValue(customer.Notes);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("pricelist");
					textWriter.WriteValue(customer.Pricelist);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("intRate");
					textWriter.WriteValue(customer.InterestRate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("term");
					// Term, Category and SalesPerson must all be non-null here, because their Name
					// or SalesName is read without a check. A null in any of them throws, and the
					// whole customer enquiry fails.
					textWriter.WriteValue(customer.Term.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("department");
					textWriter.WriteValue(customer.Department);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("currencyCode");
					textWriter.WriteValue(customer.CurrencyCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("emailInv");
					textWriter.WriteValue(customer.EmailInvoices);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("emailStat");
					textWriter.WriteValue(customer.EmailStatements);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("category");
					textWriter.WriteValue(customer.Category.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("countryCode");
					textWriter.WriteValue(customer.CountryCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("salesName");
					textWriter.WriteValue(customer.SalesPerson.SalesName);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("tradeDiscountPerc");
					textWriter.WriteValue(customer.TradeDiscount);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("updated");
					textWriter.WriteValue(customer.Updated);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("emailOso");
					textWriter.WriteValue(customer.EmailOso);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("webSite");
					textWriter.WriteValue(customer.WebSite);
					textWriter.WriteEndElement();

					// These customer fields and the workflow flags are written only for the
					// Update_2 release.
					if (Common.Release == Release.Update_2)
					{
						textWriter.WriteStartElement("creditLimitOverride");
						textWriter.WriteValue(customer.CreditLimitOverride);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("creditLimitOverrideExpiryDate");
						// The override expiry date is written through ToShortDateString, so its
						// format follows the current culture. This differs from the schema-form
						// dates that WriteValue gives in the document builders.
						textWriter.WriteValue(customer.CreditLimitExpiryDate.ToShortDateString());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("allowPartialBackorders");
						// AllowPartialBackOrders is turned into text with ToString before
						// WriteValue. If it is a bool it reads True or False with a capital
						// letter, unlike the flags passed to WriteValue directly.
						textWriter.WriteValue(customer.AllowPartialBackOrders.ToString());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("withHoldTax");
						textWriter.WriteValue(customer.WithHoldingTax);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("withHoldTaxCode");
						textWriter.WriteValue(customer.WithHoldingTaxCode);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("defaultInvoiceDocName");
						textWriter.WriteValue(customer.DocumentNameINV);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("defaultOrderDocName");
						textWriter.WriteValue(customer.DocumentNameORD);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("matrixDiscountUsed");
						textWriter.WriteValue(customer.MatrixDiscountUsed);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("matrixDiscountName");
						textWriter.WriteValue(customer.MatrixDiscountName);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("parentCustomer");
						textWriter.WriteValue(customer.ParentCustomer);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("contractPricingName");
						textWriter.WriteValue(customer.ContractPricingName);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invoiceWorkflowNew");
						textWriter.WriteValue(customer.InvoiceWorkflowNew);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invoiceWorkflowDA");
						textWriter.WriteValue(customer.InvoiceWorkflowDA);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invoiceWorkflowSO");
						textWriter.WriteValue(customer.InvoiceWorkflowSO);
						textWriter.WriteEndElement();
					}

					// shippingLocations is always written, even when empty. ShippingLocations must
					// not be null, because it is enumerated directly.
					textWriter.WriteStartElement("shippingLocations");
					foreach (CustomerShippingLocation shippingLocation in customer.ShippingLocations)
					{
						textWriter.WriteStartElement("shippingLocation");
						textWriter.WriteStartElement("name");
						textWriter.WriteValue(shippingLocation.Name);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("street1");
						textWriter.WriteValue(shippingLocation.Street1);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("street2");
						textWriter.WriteValue(shippingLocation.Street2);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("city");
						textWriter.WriteValue(shippingLocation.City);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("province");
						textWriter.WriteValue(shippingLocation.Province);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("postal");
						textWriter.WriteValue(shippingLocation.Postal);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("country");
						textWriter.WriteValue(shippingLocation.Country);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("countryCode");
						textWriter.WriteValue(shippingLocation.CountryCode);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("deliveryRouteCode");
						textWriter.WriteValue(shippingLocation.DeliveryRoute);
						textWriter.WriteEndElement();
						// An empty salesPerson element is still written when none is set, so every
						// shipping location has the same shape.
						if (shippingLocation.SalesPerson != null)
						{
							textWriter.WriteStartElement("salesPerson");
							textWriter.WriteValue(shippingLocation.SalesPerson.SalesName);
							textWriter.WriteEndElement();
						}
						else
						{
							textWriter.WriteStartElement("salesPerson");
							textWriter.WriteEndElement();
						}
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Read and validate all the sales documents listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <param name="documentType">The document type.</param>
		/// <param name="invalidDocumentList">List contained any invalid documents.</param>
		/// <returns>List that contains all the valid documents.</returns>
		private List<NorreLio.Integration.AR.Document> MapSalesDocuments(string xmlString, DocumentTypes documentType, out List<NorreLio.Integration.AR.Document> invalidDocumentList)
		{
			// Mirrors MapPurchaseDocuments for AR documents. It reads custnumber and salesname
			// instead of vendnumber, and only SO and SI get a number prefix.
			List<NorreLio.Integration.AR.Document> documentList = new List<NorreLio.Integration.AR.Document>();
			List<NorreLio.Integration.AR.Document> invalidDocuments = new List<NorreLio.Integration.AR.Document>();

			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				XmlNodeList documentXmlNodeList = xmlDoc.GetElementsByTagName("document");
				NorreLio.Integration.AR.Document document = null;
				try
				{
					foreach (XmlNode documentXmlNode in documentXmlNodeList)
					{
						document = new NorreLio.Integration.AR.Document();
						document.DocumentType = documentType;
						for (int i = 0; i < documentXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = documentXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "docno":
									string docNo = nestedXmlNode.InnerText;
									if (documentType == DocumentTypes.SO && !docNo.ToUpper().StartsWith("SO") && nestedXmlNode.InnerText.Length > 0)
									{
										docNo = string.Format("SO-{0}", nestedXmlNode.InnerText);
									}
									// Sales invoices use the "IN" prefix, so "55" becomes "IN-55".
									if (documentType == DocumentTypes.SI && !docNo.ToUpper().StartsWith("IN") && nestedXmlNode.InnerText.Length > 0)
									{
										docNo = string.Format("IN-{0}", nestedXmlNode.InnerText);
									}
									// For any sales type other than SO and SI, such as CN, the
									// number reaches the document exactly as given.
									document.DocumentNumber = docNo;
									break;
								case "docdate":
									// Unlike the purchase mapper, docdate is always assigned here.
									// Empty text gives Common.DefaultDate, and non-empty text that
									// fails to parse gives DateTime.MinValue, because TryParse
									// resets its out value on failure.
									DateTime documentDate = Common.DefaultDate;
									if (nestedXmlNode.InnerText.Length > 0)
									{
										DateTime.TryParse(nestedXmlNode.InnerText, out documentDate);
									}
									document.DocumentDate = Convert.ToDateTime(documentDate.ToShortDateString());
									break;
								case "reqdate":
									DateTime requiredDate = Common.DefaultDate;
									if (nestedXmlNode.InnerText.Length > 0)
									{
										DateTime.TryParse(nestedXmlNode.InnerText, out requiredDate);
									}
									document.RequiredDate = Convert.ToDateTime(requiredDate.ToShortDateString());
									break;
								case "custnumber":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for customer number is 50.");
									}
									// The customer is looked up even for an empty number. Term and
									// salesname below skip their lookups for empty text and leave
									// the defaulting after the loop to fill them.
									document.Customer = Customers.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
								case "reference":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for reference is 50.");
									}
									document.Reference = nestedXmlNode.InnerText;
									break;
								case "additionalinfo":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for additional info is 50.");
									}
									document.AdditionalInfo = nestedXmlNode.InnerText;
									break;
								case "field01":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 1 is 100.");
									}
									document.Field01 = nestedXmlNode.InnerText;
									break;
								case "field02":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 2 is 100.");
									}
									document.Field02 = nestedXmlNode.InnerText;
									break;
								case "field03":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 3 is 100.");
									}
									document.Field03 = nestedXmlNode.InnerText;
									break;
								case "field04":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 4 is 100.");
									}
									document.Field04 = nestedXmlNode.InnerText;
									break;
								case "field05":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 5 is 100.");
									}
									document.Field05 = nestedXmlNode.InnerText;
									break;
								case "field06":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 6 is 100.");
									}
									document.Field06 = nestedXmlNode.InnerText;
									break;
								case "field07":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 7 is 100.");
									}
									document.Field07 = nestedXmlNode.InnerText;
									break;
								case "field08":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 8 is 100.");
									}
									document.Field08 = nestedXmlNode.InnerText;
									break;
								case "field09":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 9 is 100.");
									}
									document.Field09 = nestedXmlNode.InnerText;
									break;
								case "field10":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 10 is 100.");
									}
									document.Field10 = nestedXmlNode.InnerText;
									break;
								case "field11":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 11 is 100.");
									}
									document.Field11 = nestedXmlNode.InnerText;
									break;
								case "field12":
									if (nestedXmlNode.InnerText.Length > 100)
									{
										throw new InvalidUserOperationException("The max length for field 12 is 100.");
									}
									document.Field12 = nestedXmlNode.InnerText;
									break;
								case "notes":
									if (nestedXmlNode.InnerText.Length > 4000)
									{
										throw new InvalidUserOperationException("The max length for notes is 4000.");
									}
									document.Notes = nestedXmlNode.InnerText;
									break;
								case "term":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for term is 50.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										document.Term = Terms.GetDetails(Module.AR, nestedXmlNode.InnerText, ref connection, ref transaction);
									}
									break;
								case "currencycode":
									if (nestedXmlNode.InnerText.Length > 3)
									{
										throw new InvalidUserOperationException("The max length for currency code is 3.");
									}
									// The extra true argument to CheckIfCurrencyExists is passed
									// only here and in the sales-person lookup.
									document.CurrencyCode = Currencies.CheckIfCurrencyExists(nestedXmlNode.InnerText, ref connection, ref transaction, true);
									break;
								case "salesname":
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for sales name is 50.");
									}
									if (nestedXmlNode.InnerText.Length > 0)
									{
										document.SalesPerson = NorreLio.Integration.AR.SalesPersons.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction, true);
									}
									break;
							}
						}
						// Default Term and SalesPerson so the sales builder can read their names.
						if (document.Term == null)
						{
							document.Term = new Term();
						}
						if (document.SalesPerson == null)
						{
							document.SalesPerson = new SalesPerson();
						}
						documentList.Add(document);
					}
				}
				catch (Exception exception)
				{
					document.ErrorMessage = exception.Message;
					invalidDocuments.Add(document);
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			invalidDocumentList = invalidDocuments;
			return documentList;
		}
		/// <summary>
		/// Build documents xml.
		/// </summary>
		/// <param name="documents">List of documents.</param>
		/// <param name="documentType">The document type.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildSalesDocumentsXML(List<NorreLio.Integration.AR.Document> documents, DocumentTypes documentType, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				// Purchase and sales builders share the ENQUIRIES_{type}_ pattern, so a DN file
				// from either one has the same prefix. The Guid keeps their names apart.
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_{1}_{2}_{3}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), documentType.ToString(), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (NorreLio.Integration.AR.Document document in documents)
				{
					textWriter.WriteStartElement("document");
					textWriter.WriteStartElement("docNo");
					textWriter.WriteValue(document.DocumentNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("systemDate");
					textWriter.WriteValue(document.SystemDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("docDate");
					textWriter.WriteValue(document.DocumentDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("reqDate");
					textWriter.WriteValue(document.RequiredDate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("userName");
					textWriter.WriteValue(document.UserName);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("custNumber");
					// Customer must be set on each document, because its Number and Name are read
					// directly. soldTo, written next, appears only in sales output.
					textWriter.WriteValue(document.Customer.Number);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("custName");
					textWriter.WriteValue(document.Customer.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("soldTo");
					textWriter.WriteValue(document.SoldTo);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("shipTo");
					textWriter.WriteValue(document.ShipTo);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("reference");
					textWriter.WriteValue(document.Reference);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("subTotal");
					textWriter.WriteValue(document.SubTotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vat");
					textWriter.WriteValue(document.VAT);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("total");
					textWriter.WriteValue(document.Total);
					textWriter.WriteEndElement();
					// SI, CN and DN carry the order link, history flag, tender, reserved flag,
					// costs and system time. SQ, SO and CR carry cleared and the remaining
					// quantities.
					if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("fromSO");
						// fromSO and salesOrderNumber come from IsFromOrder and
						// ConvertingDocNumber. The same ConvertingDocNumber is written again below
						// as freehandQuoteDocNumber for every sales type.
						textWriter.WriteValue(document.IsFromOrder);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("salesOrderNumber");
						textWriter.WriteValue(document.ConvertingDocNumber);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("historyTransaction");
						textWriter.WriteValue(document.IsHistoryTrans);
						textWriter.WriteEndElement();
					}
					textWriter.WriteStartElement("notes");
					textWriter.WriteValue(document.Notes);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("printed");
					textWriter.WriteValue(document.IsPrinted);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("emailed");
					textWriter.WriteValue(document.IsEmailed);
					textWriter.WriteEndElement();
					if (documentType == DocumentTypes.SQ || documentType == DocumentTypes.SO || documentType == DocumentTypes.CR)
					{
						textWriter.WriteStartElement("cleared");
						textWriter.WriteValue(document.IsCleared);
						textWriter.WriteEndElement();
					}
					if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("tenderType");
						textWriter.WriteValue(document.TenderType.Name);
						textWriter.WriteEndElement();
						if (!document.TenderType.IsAccount)
						{
							textWriter.WriteStartElement("accountNumber");
							textWriter.WriteValue(document.TenderType.AccountNumber);
							textWriter.WriteEndElement();
						}
					}
					textWriter.WriteStartElement("salesName");
					// SalesPerson must be non-null on every document here, since SalesName is read
					// for all sales types and not just some of them.
					textWriter.WriteValue(document.SalesPerson.SalesName);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("additionalInfo");
					textWriter.WriteValue(document.AdditionalInfo);
					textWriter.WriteEndElement();
					if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("reserved");
						textWriter.WriteValue(document.IsReserved);
						textWriter.WriteEndElement();
					}
					textWriter.WriteStartElement("currencyCode");
					textWriter.WriteValue(document.CurrencyCode);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("isForeign");
					textWriter.WriteValue(document.IsForeign);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("subTotalF");
					textWriter.WriteValue(document.SubTotalF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vatF");
					textWriter.WriteValue(document.VATF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("totalF");
					textWriter.WriteValue(document.TotalF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("exchangeRate");
					textWriter.WriteValue(document.ExchangeRate);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("terms");
					textWriter.WriteValue(document.Term.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("department");
					// As in the purchase builder, the department name is looked up once per
					// document on the thread's connection while the temp file is still open. A
					// long list means as many lookups as documents.
					textWriter.WriteValue(Departments.GetDepartmentName(document.Department, ref connection, ref transaction));
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field01");
					textWriter.WriteValue(document.Field01);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field02");
					textWriter.WriteValue(document.Field02);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field03");
					textWriter.WriteValue(document.Field03);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field04");
					textWriter.WriteValue(document.Field04);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field05");
					textWriter.WriteValue(document.Field05);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field06");
					textWriter.WriteValue(document.Field06);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field07");
					textWriter.WriteValue(document.Field07);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field08");
					textWriter.WriteValue(document.Field08);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field09");
					textWriter.WriteValue(document.Field09);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field10");
					textWriter.WriteValue(document.Field10);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field11");
					textWriter.WriteValue(document.Field11);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field12");
					textWriter.WriteValue(document.Field12);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedSubTotal");
					textWriter.WriteValue(document.FormattedSubtotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedVAT");
					textWriter.WriteValue(document.FormattedVAT);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedTotal");
					textWriter.WriteValue(document.FormattedTotal);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field13");
					// field13 and field14 exist only in the sales output; the purchase builder
					// stops at field12.
					textWriter.WriteValue(document.Field13);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("field14");
					textWriter.WriteValue(document.Field14);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountPerc");
					textWriter.WriteValue(document.DiscountPerc);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountAmt");
					textWriter.WriteValue(document.DiscountAmt);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("discountAmtF");
					textWriter.WriteValue(document.DiscountAmtF);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("formattedDiscount");
					textWriter.WriteValue(document.FormattedDiscountAmt);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("freehandQuoteDocNumber");
					textWriter.WriteValue(document.ConvertingDocNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("statusCode");
					textWriter.WriteValue(document.Status);
					textWriter.WriteEndElement();
					// The credit note reason appears only on credit notes, and isRepair only on CR
					// documents.
					if (documentType == DocumentTypes.CN)
					{
						textWriter.WriteStartElement("creditNoteReasonCode");
						textWriter.WriteValue(document.CreditNoteReason);
						textWriter.WriteEndElement();
					}
					textWriter.WriteStartElement("bookmarked");
					textWriter.WriteValue(document.IsBookmark);
					textWriter.WriteEndElement();
					if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN || documentType == DocumentTypes.DN)
					{
						textWriter.WriteStartElement("systemDateTime");
						textWriter.WriteValue(document.SystemDateTime);
						textWriter.WriteEndElement();
					}
					if (documentType == DocumentTypes.CR)
					{
						textWriter.WriteStartElement("isRepair");
						textWriter.WriteValue(document.IsRepair);
						textWriter.WriteEndElement();
					}
					textWriter.WriteStartElement("lines");
					foreach (NorreLio.Integration.AR.DocumentLine line in document.Lines)
					{
						textWriter.WriteStartElement("line");
						textWriter.WriteStartElement("lineNo");
						textWriter.WriteValue(line.LineNumber);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("partNumber");
						textWriter.WriteValue(line.Part.Number);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("partDesc");
						textWriter.WriteValue(line.Part.Description);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("location");
						textWriter.WriteValue(line.Location);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("quantity");
						textWriter.WriteValue(line.Quantity);
						textWriter.WriteEndElement();
						if (documentType == DocumentTypes.SQ || documentType == DocumentTypes.SO || documentType == DocumentTypes.CR)
						{
							textWriter.WriteStartElement("quantityRemaining");
							textWriter.WriteValue(line.QuantityRemain);
							textWriter.WriteEndElement();
						}
						textWriter.WriteStartElement("unitOfMeasure");
						textWriter.WriteValue(line.UnitOfMeasure);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("type");
						textWriter.WriteValue(line.Part.Type.ToString().ToUpper());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceExcl");
						textWriter.WriteValue(line.UnitPriceExcl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalExcl");
						textWriter.WriteValue(line.LineTotalExcl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineVAT");
						textWriter.WriteValue(line.LineTaxAmt);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceIncl");
						textWriter.WriteValue(line.UnitPriceIncl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalIncl");
						textWriter.WriteValue(line.LineTotalIncl);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("taxCode");
						textWriter.WriteValue(line.TaxCode);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceExclF");
						textWriter.WriteValue(line.UnitPriceExclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalExclF");
						textWriter.WriteValue(line.LineTotalExclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineVATF");
						textWriter.WriteValue(line.LineTaxAmtF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitPriceInclF");
						textWriter.WriteValue(line.UnitPriceInclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineTotalInclF");
						textWriter.WriteValue(line.LineTotalInclF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField01");
						textWriter.WriteValue(line.InvField01);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField02");
						textWriter.WriteValue(line.InvField02);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField03");
						textWriter.WriteValue(line.InvField03);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField04");
						textWriter.WriteValue(line.InvField04);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField05");
						textWriter.WriteValue(line.InvField05);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("invField06");
						textWriter.WriteValue(line.InvField06);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField01");
						textWriter.WriteValue(line.LineField01);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField02");
						textWriter.WriteValue(line.LineField02);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField03");
						textWriter.WriteValue(line.LineField03);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField04");
						textWriter.WriteValue(line.LineField04);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField05");
						textWriter.WriteValue(line.LineField05);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField06");
						textWriter.WriteValue(line.LineField06);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField07");
						textWriter.WriteValue(line.LineField07);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField08");
						textWriter.WriteValue(line.LineField08);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField09");
						textWriter.WriteValue(line.LineField09);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField10");
						textWriter.WriteValue(line.LineField10);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField11");
						textWriter.WriteValue(line.LineField11);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineField12");
						textWriter.WriteValue(line.LineField12);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountPerc");
						textWriter.WriteValue(line.LineDiscountPerc);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountAmt");
						textWriter.WriteValue(line.LineDiscountAmt);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("lineDiscountAmtF");
						textWriter.WriteValue(line.LineDiscountAmtF);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("stockQuantity");
						textWriter.WriteValue(line.StockQuantity);
						textWriter.WriteEndElement();
						if (documentType == DocumentTypes.SQ || documentType == DocumentTypes.SO || documentType == DocumentTypes.CR)
						{
							textWriter.WriteStartElement("stockQuantityRemaining");
							textWriter.WriteValue(line.StockQuantityRemaining);
							textWriter.WriteEndElement();
						}
						textWriter.WriteStartElement("stockUnitOfMeasure");
						textWriter.WriteValue(line.StockUnitOfMeasure);
						textWriter.WriteEndElement();
						if (documentType == DocumentTypes.SI || documentType == DocumentTypes.CN || documentType == DocumentTypes.DN)
						{
							textWriter.WriteStartElement("standardCost");
							textWriter.WriteValue(line.StandardCost);
							textWriter.WriteEndElement();
							textWriter.WriteStartElement("lastPPUnit");
							textWriter.WriteValue(line.LastPPUnit);
							textWriter.WriteEndElement();
							textWriter.WriteStartElement("costOfGoodsSold");
							// costOfGoodsSold appears only in sales output. It follows the
							// standardCost and lastPPUnit pair that the purchase builder also
							// writes for its invoice types.
							textWriter.WriteValue(line.CostOfGoodsSold);
							textWriter.WriteEndElement();
						}

						// The bin and serial layout below is the same as in the purchase builder,
						// including the split at database version 1298.
						if (Common.DatabaseVersion >= 1298)
						{
							textWriter.WriteStartElement("binids");
							for (int i = 0; i < line.BinIds.Count; i++)
							{
								textWriter.WriteStartElement("bin");
								textWriter.WriteStartElement("bincode");
								textWriter.WriteValue(line.BinIds[i].BinCode);
								textWriter.WriteEndElement();
								textWriter.WriteStartElement("quantity");
								textWriter.WriteValue(line.BinIds[i].Quantity);
								textWriter.WriteEndElement();
								//individual serials
								textWriter.WriteStartElement("lineSerialNumbers");
								foreach (NorreLio.Classes.clSerialNumber clspair in line.BinIds[i].SerialNumbers)
								{
									textWriter.WriteStartElement("lineSerialNumber");
									textWriter.WriteStartElement("serialNumber");
									textWriter.WriteValue(clspair.SerialNumber);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("quantity");
									textWriter.WriteValue(clspair.Quantity);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("unit");
									textWriter.WriteValue(clspair.Unit);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("id");
									textWriter.WriteValue(clspair.ID);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expires");
									textWriter.WriteValue(clspair.ExpiryDateExists);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expiryDate");
									textWriter.WriteValue(clspair.ExpiryDate);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("serialLotType");
									textWriter.WriteValue(clspair.SerialLotType);
									textWriter.WriteEndElement();
									textWriter.WriteEndElement();
								}
								textWriter.WriteEndElement();
								textWriter.WriteEndElement();
							}
							textWriter.WriteEndElement();
						}
						else
						{
							for (int i = 0; i < line.BinIds.Count; i++)
							{
								textWriter.WriteStartElement("lineSerialNumbers");
								foreach (NorreLio.Classes.clSerialNumber clspair in line.BinIds[i].SerialNumbers)
								{
									textWriter.WriteStartElement("lineSerialNumber");
									textWriter.WriteStartElement("serialNumber");
									textWriter.WriteValue(clspair.SerialNumber);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("quantity");
									textWriter.WriteValue(clspair.Quantity);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("unit");
									textWriter.WriteValue(clspair.Unit);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("id");
									textWriter.WriteValue(clspair.ID);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expires");
									textWriter.WriteValue(clspair.ExpiryDateExists);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("expiryDate");
									textWriter.WriteValue(clspair.ExpiryDate);
									textWriter.WriteEndElement();
									textWriter.WriteStartElement("serialLotType");
									textWriter.WriteValue(clspair.SerialLotType);
									textWriter.WriteEndElement();
									textWriter.WriteEndElement();
								}
								textWriter.WriteEndElement();
							}
						}
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Build customer categories xml.
		/// </summary>
		/// <param name="customerCategories">List of customer categories.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildCustomerCategoriesXML(List<NorreLio.Integration.AR.Category> customerCategories, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_CUST_CAT_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (NorreLio.Integration.AR.Category category in customerCategories)
				{
					// Each category becomes a customerCategory element. The
					// customerCategoryEnquiries root around them is written by
					// GetCustomerCategories.
					textWriter.WriteStartElement("customerCategory");
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(category.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("description");
					textWriter.WriteValue(category.Description);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("inactive");
					textWriter.WriteValue(category.InActive);
					textWriter.WriteEndElement();
					// The seven Update_2 fields follow inactive in a fixed order. On other
					// releases each category carries only name, description and inactive.
					if (Common.Release == Release.Update_2)
					{
						textWriter.WriteStartElement("isHP");
						textWriter.WriteValue(category.IsHP);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("isDefDep");
						textWriter.WriteValue(category.ISDefDep);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("isDefIns");
						textWriter.WriteValue(category.ISDefIns);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("isDefFinChrge");
						textWriter.WriteValue(category.ISDefFinChrge);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("installSaleFC");
						textWriter.WriteValue(category.InstallSaleFC);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("installSaleTaxCode");
						textWriter.WriteValue(category.InstallSaleTaxCode);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("arrPenalty");
						textWriter.WriteValue(category.ArrPenalty);
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Read and validate all the inventory categories listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <returns>List that contains all the inventory categories.</returns>
		private List<Category> MapInventoryCategories(string xmlString)
		{
			// Only categoryname children are read. Any other child of a category element is
			// ignored, whatever its content.
			List<Category> categoryList = new List<Category>();
			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				XmlNodeList categoryXmlNodeList = xmlDoc.GetElementsByTagName("category");
				Category category = null;
				try
				{
					foreach (XmlNode categoryXmlNode in categoryXmlNodeList)
					{
						// If a category element has no categoryname child, the previous category,
						// or null, is added again.
						for (int i = 0; i < categoryXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = categoryXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "categoryname":
									// Unlike most fields, an empty name is refused outright.
									// <categoryName></categoryName> throws "Category Name is
									// required." before any lookup.
									if (nestedXmlNode.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Category Name is required.");
									}
									if (nestedXmlNode.InnerText.Length > 20)
									{
										throw new InvalidUserOperationException("The max length for category name is 20.");
									}
									// Categories.GetDetails is called once per element. The list
									// keeps request order and holds a category twice if the
									// request names it twice.
									category = Categories.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
							}
						}
						categoryList.Add(category);
					}
				}
				catch (Exception exception)
				{
					// The error goes to the caller, as in the other mappers; before the first
					// category is read there is nothing else to hold the message.
					if (category != null)
					{
						category.ErrorMessage = exception.Message;
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return categoryList;
		}
		/// <summary>
		/// Build inventory categories xml.
		/// </summary>
		/// <param name="inventoryCategories">List of inventory categories.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildInventoryCategoriesXML(List<Category> inventoryCategories, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_INV_CAT_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (Category category in inventoryCategories)
				{
					// This builder serves both the inventory and the webstore category enquiries.
					// Any change here alters both outputs in the same way.
					textWriter.WriteStartElement("inventoryCategory");
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(category.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("description");
					textWriter.WriteValue(category.Description);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("inactive");
					textWriter.WriteValue(category.InActive);
					textWriter.WriteEndElement();
					if (Common.Release == Release.Update_2)
					{
						textWriter.WriteStartElement("useMinimumMarginPerc");
						textWriter.WriteValue(category.UseMinimumMarginPerc);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("minimumMarginPerc");
						textWriter.WriteValue(category.MinimumMarginPerc);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("minimumMarginPercAction");
						textWriter.WriteValue(category.MinimumMarginAction.ToString());
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Build inventory locations xml.
		/// </summary>
		/// <param name="inventoryLocations">List of inventory locations.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildInventoryLocationXML(List<Location> inventoryLocations, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_INV_LOC_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (Location location in inventoryLocations)
				{
					// Each location writes name, description, isDefault, type and the four flags
					// custSales, custReturn, vendReceive and vendReturn. type is turned into text
					// with ToString first, while the others go straight to WriteValue.
					textWriter.WriteStartElement("inventoryLocation");
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(location.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("description");
					textWriter.WriteValue(location.Description);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("isDefault");
					textWriter.WriteValue(location.IsDefault);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("type");
					textWriter.WriteValue(location.Type.ToString());
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("custSales");
					textWriter.WriteValue(location.CustSales);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("custReturn");
					textWriter.WriteValue(location.CustReturn);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vendReceive");
					textWriter.WriteValue(location.VendReceive);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("vendReturn");
					textWriter.WriteValue(location.VendReturn);
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Read and validate all the inventory items listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <returns>List that contains all the inventory items.</returns>
		private List<InventoryItem> MapInventoryItems(string xmlString)
		{
			List<InventoryItem> inventoryItemList = new List<InventoryItem>();
			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				// The tag inventoryItem is matched exactly, including its capital I, so
				// <inventoryitem> elements are ignored. Children are lowercased before matching,
				// so partNumber may use any casing.
				XmlNodeList inventoryItemsXmlNodeList = xmlDoc.GetElementsByTagName("inventoryItem");
				InventoryItem inventoryItem = null;
				try
				{
					foreach (XmlNode inventoryItemXmlNode in inventoryItemsXmlNodeList)
					{
						for (int i = 0; i < inventoryItemXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = inventoryItemXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "partnumber":
									if (nestedXmlNode.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Part Number is required.");
									}
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for part number is 50.");
									}
									inventoryItem = InventoryItems.GetDetailsExt(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
							}
						}
						// An inventoryItem element with no partNumber child adds the previously
						// fetched item again, or null if it is the first element.
						inventoryItemList.Add(inventoryItem);
					}
				}
				catch (Exception exception)
				{
					// The error goes to the caller, as in the other mappers; before the first
					// item is read there is nothing else to hold the message.
					if (inventoryItem != null)
					{
						inventoryItem.ErrorMessage = exception.Message;
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return inventoryItemList;
		}
		/// <summary>
		/// Build inventory items xml.
		/// </summary>
		/// <param name="inventoryItems">List of inventory items.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildInventoryItemsXML(List<InventoryItem> inventoryItems, out string xmlString)
		{
			// Unlike the other builders, this one uses XmlWriter.Create inside a using block and
			// writes a complete document with its own root. It has no writer to close in finally.
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_INV_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));

				XmlWriterSettings settings = new XmlWriterSettings();
				settings.Indent = true;
				settings.IndentChars = "\t";
				// UTF-8 without a byte order mark, so File.ReadAllText returns the text with no
				// leading BOM character.
				settings.Encoding = new UTF8Encoding(false);
				// CheckCharacters is off, so item text holding characters that XML forbids is
				// written as-is rather than making the writer throw.
				settings.CheckCharacters = false;

				// XmlWriter.Create is disposed by using, so the file is complete before it is read
				// back below.
				using (XmlWriter textWriter = XmlWriter.Create(tempFilePath, settings))
				{
					// This builder writes the declaration and root itself, unlike the other
					// builders, which write only record fragments.
					textWriter.WriteStartDocument();
					textWriter.WriteStartElement("inventoryItemsEnquiries");
					// The attribute values "itemCount" and "serviceCount" are placeholders. The
					// caller swaps them for real counts after the whole list has been written, so
					// these two strings must stay in step with the Replace calls in each
					// GetInventoryItems and GetWebstoreItems method.
					textWriter.WriteAttributeString("items", "itemCount");
					textWriter.WriteAttributeString("services", "serviceCount");
					// XmlWriter.Create allows only one root by default. Writing every item inside
					// inventoryItemsEnquiries is what lets the output hold more than one
					// inventoryItem.
					foreach (InventoryItem item in inventoryItems)
					{
						textWriter.WriteStartElement("inventoryItem");
						// Every value goes through ToString, so each property read here must be
						// non-null, including nested ones such as Category.Name. Numbers and dates
						// take the current culture's format, and a bool reads True or False.
						textWriter.WriteElementString("partNumber", item.Number.ToString());
						textWriter.WriteElementString("description", item.Description.ToString());
						textWriter.WriteElementString("type", item.Type.ToString());
						textWriter.WriteElementString("category", item.Category.Name.ToString());
						textWriter.WriteElementString("accountSet", item.AccountSet.ToString());
						textWriter.WriteElementString("costOnPO", item.CostOnPO.ToString());
						textWriter.WriteElementString("useLPPOnPO", item.UseLastPPOnPO.ToString());
						textWriter.WriteElementString("reorderQty", item.ReorderQuantity.ToString());
						textWriter.WriteElementString("buyUnit", item.BuyUnit.ToString());
						textWriter.WriteElementString("buyStockUnit", item.BuyStockUnit.ToString());
						textWriter.WriteElementString("buyToStock", item.BuyToStock.ToString());
						textWriter.WriteElementString("allowPriceChange", item.AllowPriceChange.ToString());
						textWriter.WriteElementString("lastSaleDate", item.LastSaleDate.ToString());
						textWriter.WriteElementString("lastPurchaseDate", item.LastPurchasedDate.ToString());
						textWriter.WriteElementString("lastPPUnit", item.LastPPPerUnit.ToString());
						textWriter.WriteElementString("lastUpdated", item.Updated.ToString());
						textWriter.WriteElementString("useBOM", item.UseBOM.ToString());
						textWriter.WriteElementString("BOMQty", item.BOMQuantity.ToString());
						textWriter.WriteElementString("additionalInfo", item.AdditionalInfo.ToString());
						textWriter.WriteElementString("inactive", item.InActive.ToString());
						textWriter.WriteElementString("sumAvailable", item.TotalAvailableQuantity.ToString());
						textWriter.WriteElementString("sumAllocated", item.TotalAllocatedQuantity.ToString());
						textWriter.WriteElementString("sumOnHandQty", item.TotalOnHandQuantity.ToString());
						textWriter.WriteElementString("sumOnHandValue", item.TotalOnHandValue.ToString());
						textWriter.WriteElementString("sumOnPurchaseOrder", item.TotalOnPurchaseOrder.ToString());
						textWriter.WriteElementString("sumOpeningQty", item.TotalOpeningQuantity.ToString());
						textWriter.WriteElementString("partExtendedDesc", item.ExtendedDesc.ToString());
						textWriter.WriteElementString("sumOpeningValue", item.TotalOpeningValue.ToString());
						textWriter.WriteElementString("sumQtyYearStart", item.QuantityYearStart.ToString());
						textWriter.WriteElementString("sumValYearStart", item.ValueYearStart.ToString());
						textWriter.WriteElementString("sumQtySoldLY", item.QuantitySoldLY.ToString());
						textWriter.WriteElementString("sumAmtSoldLY", item.AmountSoldLY.ToString());
						textWriter.WriteElementString("sumAmtSoldYTD", item.AmountSoldYTD.ToString());
						textWriter.WriteElementString("sumQtySoldYTD", item.QuantitySoldYTD.ToString());
						textWriter.WriteElementString("sumCOGSLY", item.CostOfGoodsLY.ToString());
						textWriter.WriteElementString("sumCOGSYTD", item.CostOfGoodsYTD.ToString());
						textWriter.WriteElementString("sumNumTransLY", item.TransactionCountLY.ToString());
						textWriter.WriteElementString("sumNumTransYTD", item.TransactionCountYTD.ToString());

						// Items carry six free fields, fewer than the twelve of vendors and
						// customers. They come after autoBuild and the summary figures.
						textWriter.WriteElementString("autoBuild", item.AutoBuild.ToString());
						textWriter.WriteElementString("field01", item.Field01.ToString());
						textWriter.WriteElementString("field02", item.Field02.ToString());
						textWriter.WriteElementString("field03", item.Field03.ToString());
						textWriter.WriteElementString("field04", item.Field04.ToString());
						textWriter.WriteElementString("field05", item.Field05.ToString());
						textWriter.WriteElementString("field06", item.Field06.ToString());
						textWriter.WriteElementString("barCode", item.BarCode.ToString());
						textWriter.WriteElementString("standardCost", item.StandardCost.ToString());
						textWriter.WriteElementString("binLocation", item.BinLocation.ToString());
						textWriter.WriteElementString("sellUnit", item.SellUnit.ToString());
						textWriter.WriteElementString("sellStockUnit", item.SellStockUnit.ToString());
						textWriter.WriteElementString("sellFromStock", item.SellFromStock.ToString());
						textWriter.WriteElementString("itemNumConvUsed", item.UseItemNumberConvention.ToString());
						textWriter.WriteElementString("itemNumConvName", item.ItemNumberConvention.ToString());
						textWriter.WriteElementString("itemSegment1", item.ItemSegment1.ToString());
						textWriter.WriteElementString("itemSegment2", item.ItemSegment2.ToString());
						textWriter.WriteElementString("itemSegment3", item.ItemSegment3.ToString());
						textWriter.WriteElementString("itemSegment4", item.ItemSegment4.ToString());
						textWriter.WriteElementString("isSerialType", item.IsSerialType.ToString());
						textWriter.WriteElementString("serialType", item.SerialType.ToString());
						textWriter.WriteElementString("repairCharge", item.RepairCharge.ToString());
						if (Common.Release == Release.Update_2)
						{
							textWriter.WriteElementString("barCode2", item.BarCode2.ToString());
							textWriter.WriteElementString("webstoreItem", item.WebstoreItem.ToString());
							textWriter.WriteElementString("dimensionProfileCode", item.DimensionProfileCode.ToString());
							// The size and weight fields need Update_2 and database version 1344
							// or later. Convert.ToString is used here instead of calling ToString
							// on the value directly.
							if (Common.DatabaseVersion >= 1344)
							{
								textWriter.WriteElementString("mass", System.Convert.ToString(item.Mass));
								textWriter.WriteElementString("volumetricWeight", System.Convert.ToString(item.VolumetricWeight));
								textWriter.WriteElementString("unitOfMeasure", System.Convert.ToString(item.UnitOfMeasure));
								textWriter.WriteElementString("width", System.Convert.ToString(item.W));
								textWriter.WriteElementString("height", System.Convert.ToString(item.H));
								textWriter.WriteElementString("depth", System.Convert.ToString(item.D));
								textWriter.WriteElementString("cube", System.Convert.ToString(item.Cube));
								textWriter.WriteElementString("factor", System.Convert.ToString(item.Factor));
							}
						}
						// The four nested collections are always written as wrapper elements, even
						// when empty, in the order locations, pricelists, vendors, images. Each
						// collection must be non-null, because it is enumerated directly.
						textWriter.WriteStartElement("locations");
						foreach (ItemLocation location in item.ItemLocations)
						{
							textWriter.WriteStartElement("location");
							textWriter.WriteElementString("name", location.Name.ToString());
							textWriter.WriteElementString("qtyAvailable", location.QuantityAvailable.ToString());
							textWriter.WriteElementString("qtyAllocated", location.QuantityAllocated.ToString());
							textWriter.WriteElementString("qtyOnHandQty", location.OnHandQuantity.ToString());
							textWriter.WriteElementString("qtyOnHandValue", location.OnHandValue.ToString());
							textWriter.WriteElementString("qtyOnPurchaseOrder", location.QuantityOnPurchaseOrder.ToString());
							textWriter.WriteElementString("qtyOpeningQty", location.OpeningQuantity.ToString());
							textWriter.WriteElementString("qtyOpeningValue", location.OpeningValue.ToString());
							textWriter.WriteElementString("reorderPoint", location.ReorderQuantity.ToString());
							textWriter.WriteEndElement();
						}
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("pricelists");
						foreach (ItemPricelist price in item.ItemPricelists)
						{
							textWriter.WriteStartElement("pricelist");
							textWriter.WriteElementString("name", price.Name.ToString());
							textWriter.WriteElementString("sellingPrice", price.SellingPrice.ToString());
							textWriter.WriteEndElement();
						}
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("vendors");
						foreach (ItemVendor vendor in item.ItemVendors)
						{
							textWriter.WriteStartElement("vendor");
							// The linked vendor's Number is written as number. The ItemVendor's
							// own Number is written as partNumber.
							textWriter.WriteElementString("number", vendor.Vendor.Number.ToString());
							textWriter.WriteElementString("partNumber", vendor.Number.ToString());
							textWriter.WriteElementString("description", vendor.Description.ToString());
							textWriter.WriteElementString("warrantyDays", vendor.WarrentyDays.ToString());
							textWriter.WriteElementString("price", vendor.Price.ToString());
							textWriter.WriteElementString("preferred", vendor.IsPreferred.ToString());
							textWriter.WriteElementString("discPerc", vendor.DiscountPercentage.ToString());
							if (Common.Release == Release.Update_2)
							{
								textWriter.WriteElementString("localPrice", vendor.LocalPrice.ToString());
								textWriter.WriteElementString("landedCostFactor", vendor.LandedCostFactor.ToString());
								textWriter.WriteElementString("estimatedLandedCost", vendor.EstimatedLandedCost.ToString());
							}
							textWriter.WriteEndElement();
						}
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("images");
						foreach (ItemImage image in item.ItemImages)
						{
							textWriter.WriteStartElement("image");
							textWriter.WriteElementString("id", image.ID.ToString());
							textWriter.WriteElementString("data", image.Data.ToString());
							textWriter.WriteElementString("isDefault", image.IsDefault.ToString());
							textWriter.WriteEndElement();
						}
						textWriter.WriteEndElement();
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
					// The explicit end above has already closed the root. WriteEndDocument
					// finishes the document before the using block disposes the writer.
					textWriter.WriteEndDocument();
				}

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				// Only the file is handled in finally. On an exception, leaving the using block
				// has already disposed the writer before control gets here, so the file is free to
				// delete.
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Read and validate all the inventory adjustments listnes in a xml string.
		/// </summary>
		/// <param name="xmlString">The xml string that contains the data.</param>
		/// <returns>List that contains all the inventory adjustments.</returns>
		private List<Adjustment> MapInventoryAjustments(string xmlString)
		{
			List<NorreLio.Integration.Inv.Adjustment> result = new List<Adjustment>();
			try
			{
				XmlDocument xmlDoc = new XmlDocument();
				xmlDoc.XmlResolver = null;
				xmlDoc.LoadXml(xmlString);
				// inventoryAdjustment is matched exactly. Inside it only docNumber is read, and it
				// must be non-empty and at most 50 characters.
				XmlNodeList inventoryAdjustmentsXmlNodeList = xmlDoc.GetElementsByTagName("inventoryAdjustment");
				NorreLio.Integration.Inv.Adjustment adjustment = null;
				try
				{
					foreach (XmlNode adjustmentXmlNode in inventoryAdjustmentsXmlNodeList)
					{
						for (int i = 0; i < adjustmentXmlNode.ChildNodes.Count; i++)
						{
							XmlNode nestedXmlNode = adjustmentXmlNode.ChildNodes[i];

							switch (nestedXmlNode.Name.ToLower())
							{
								case "docnumber":
									if (nestedXmlNode.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Document Number is required.");
									}
									if (nestedXmlNode.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for document number is 50.");
									}
									adjustment = Adjustments.GetDetails(nestedXmlNode.InnerText, ref connection, ref transaction);
									break;
							}
						}
						// An element without docNumber adds the previous adjustment again, or null
						// if it is the first one.
						result.Add(adjustment);
					}
				}
				catch (Exception exception)
				{
					// The error goes to the caller, as in the other mappers; before the first
					// adjustment is read there is nothing else to hold the message.
					if (adjustment != null)
					{
						adjustment.ErrorMessage = exception.Message;
					}
					throw;
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}
			return result;
		}
		/// <summary>
		/// Build inventory adjustments xml.
		/// </summary>
		/// <param name="inventoryAdjustments">List of inventory adjustments.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildInventoryAdjustmentsXML(List<Adjustment> inventoryAdjustments, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				// This uses the same ENQUIRIES_INV_ file name pattern as the inventory items
				// builder.
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_INV_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (NorreLio.Integration.Inv.Adjustment adjustment in inventoryAdjustments)
				{
					// Each adjustment writes eight header elements and then a lines list. The
					// journal date and the numbers are turned into text first, so their format
					// follows the current culture.
					textWriter.WriteStartElement("inventoryAdjustment");
					textWriter.WriteStartElement("docNumber");
					textWriter.WriteValue(adjustment.DocNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("journalDate");
					textWriter.WriteValue(adjustment.JournalDate.ToShortDateString());
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("userName");
					textWriter.WriteValue(adjustment.UserName);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("location");
					textWriter.WriteValue(adjustment.Location);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("comment");
					textWriter.WriteValue(adjustment.Comment);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("accountNumber");
					textWriter.WriteValue(adjustment.AccountNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("total");
					textWriter.WriteValue(adjustment.Total.ToString());
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("department");
					// A department of zero is written as an empty element rather than "0".
					textWriter.WriteValue(adjustment.Department == 0 ? "" : adjustment.Department.ToString());
					textWriter.WriteEndElement();

					textWriter.WriteStartElement("lines");
					// Lines carry only the line number, part number, quantity and unit cost. The
					// lines wrapper is written even when an adjustment has no lines.
					foreach (NorreLio.Integration.Inv.AdjustmentLine line in adjustment.Lines)
					{
						textWriter.WriteStartElement("line");
						textWriter.WriteStartElement("lineNo");
						textWriter.WriteValue(line.LineNo.ToString());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("partNumber");
						textWriter.WriteValue(line.PartNumber);
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("quantity");
						textWriter.WriteValue(line.Quantity.ToString());
						textWriter.WriteEndElement();
						textWriter.WriteStartElement("unitCost");
						textWriter.WriteValue(line.UnitCost.ToString());
						textWriter.WriteEndElement();
						textWriter.WriteEndElement();
					}
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// Build tender types xml.
		/// </summary>
		/// <param name="tenderTypes">List of tender types.</param>
		/// <param name="xmlString">The resultant xml string.</param>
		/// <returns>True if values are returned in xml; an error while building is passed on.</returns>
		private bool BuildTenderTypesXML(List<TenderType> tenderTypes, out string xmlString)
		{
			bool result = false;
			string resultXml = string.Empty;
			string tempFilePath = string.Empty;
			XmlTextWriter textWriter = null;
			try
			{
				string xmlDirectoryPath = string.Format("{0}\\Obberen\\XML\\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
				if (!Directory.Exists(xmlDirectoryPath))
				{
					Directory.CreateDirectory(xmlDirectoryPath);
				}
				tempFilePath = string.Format("{0}\\Obberen\\XML\\ENQUIRIES_TENDERTYPES_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
				textWriter = new XmlTextWriter(tempFilePath, Encoding.UTF8);
				textWriter.Formatting = Formatting.Indented;
				textWriter.Indentation = 1;
				textWriter.IndentChar = '\t';

				foreach (NorreLio.Integration.TenderType tenderType in tenderTypes)
				{
					// Each tenderType element carries name, description, the account number under
					// the name glNumber, two flags and the display order.
					textWriter.WriteStartElement("tenderType");
					textWriter.WriteStartElement("name");
					textWriter.WriteValue(tenderType.Name);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("description");
					textWriter.WriteValue(tenderType.Description);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("glNumber");
					textWriter.WriteValue(tenderType.AccountNumber);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("inactive");
					textWriter.WriteValue(tenderType.InActive);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("onAccount");
					// onAccount is the same IsAccount flag that decides whether the document
					// builders write accountNumber for a document's tender.
					textWriter.WriteValue(tenderType.IsAccount);
					textWriter.WriteEndElement();
					textWriter.WriteStartElement("displayOrder");
					// Index is zero-based, so displayOrder starts at 1. Index 0 is written as 1.
					textWriter.WriteValue(tenderType.Index + 1);
					textWriter.WriteEndElement();
					textWriter.WriteEndElement();
				}

				textWriter.Close();

				result = true;
				resultXml = File.ReadAllText(tempFilePath);
			}
			catch
			{
				result = false;
				resultXml = string.Empty;
				throw;
			}
			finally
			{
				if (textWriter != null)
				{
					textWriter.Close();
				}
				if (File.Exists(tempFilePath))
				{
					File.Delete(tempFilePath);
				}
			}
			xmlString = resultXml;
			return result;
		}
		/// <summary>
		/// These are static fields kept per thread, so every instance on a thread shares one
		/// connection and transaction, and enquiries on other threads do not touch them. Each
		/// enquiry overwrites the connection, and transaction is only ever passed by ref to the
		/// helpers.
		/// </summary>
		[ThreadStatic]
		private static SqlConnection connection = null;
		/// <summary>
		/// Like connection, this field stays null on a thread unless a helper assigns it through
		/// one of the ref parameters.
		/// </summary>
		[ThreadStatic]
		private static SqlTransaction transaction = null;
	}
}

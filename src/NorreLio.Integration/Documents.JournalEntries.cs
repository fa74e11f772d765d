/*
 * Reads an XML string of journalEntry elements into JournalEntry objects and sorts each into a
 * valid or an invalid list. For each entry node, the header children are read first. The profit
 * centre template, comment, currency and header totals are then checked. Each line under the lines
 * element is read in three passes: module, then account and amounts, then currency, apply and tax
 * details. Apply-document mapping, tax calculation and profit centre allocation follow for each
 * line. Lookups share the class's connection and transaction fields by ref. A failure inside an
 * entry marks only that entry invalid.
 */
using NorreLio.Classes;
using NorreLio.Integration.GL;
using System;
using System.Collections.Generic;
using System.Linq;

namespace NorreLio.Integration
{
	public partial class Documents : BaseClass
	{
		#region Journal Entry

		/// <summary>
		/// Parses journalEntry elements and returns those passing all checks. The entries that fail
		/// are returned through invalidJournalEntryList.
		/// </summary>
		private List<JournalEntry> MapJournalEntriesNew(string xmlString, DocumentTypes documentType, out List<JournalEntry> invalidJournalEntryList)
		{
			// validEntries collects entries that get through every check. invalidEntries collects
			// entries whose processing threw, each carrying its error message. The first is the
			// return value and the second is handed back through the out parameter.
			List<JournalEntry> validEntries = new List<JournalEntry>();
			List<JournalEntry> invalidEntries = new List<JournalEntry>();
			try
			{
				// Loading happens outside the per-entry try. Malformed XML therefore reaches the
				// outer catch and is rethrown, and no entries of either kind are returned.
				System.Xml.XmlDocument xmlDoc = new System.Xml.XmlDocument();
				xmlDoc.LoadXml(xmlString);
				// Tag lookup here is case-sensitive, while child element names below are compared
				// in lower case.
				System.Xml.XmlNodeList nodes = xmlDoc.GetElementsByTagName("journalEntry");
				// Declared outside the loop so the per-entry catch can still reach the entry that
				// was being built when something failed.
				JournalEntry journalEntry = null;
				//MAIN JE NODE

				foreach (System.Xml.XmlNode node in nodes)
				{
					// Each node gets its own try block, so one bad entry does not stop the
					// remaining journalEntry nodes from being parsed.
					try
					{
						// The header exchange rate. It starts at 1 so that an entry with no
						// exchangerate element converts at a rate of 1.
						decimal exchangeRate = 1;
						// debits and credits first hold the header totaldebits and totalcredits
						// values. After the lines are read they are overwritten with totals
						// rebuilt from the GL lines.
						decimal debits = 0;
						decimal credits = 0;
						// A fresh JournalEntry is made for every node. Nothing from the previous
						// node's entry carries over except through the shared connection and
						// transaction.
						journalEntry = new JournalEntry();
						journalEntry.DocumentType = documentType;
						journalEntry.UserName = Common.Username;
						// Holds the position of the lines child within the node. It stays -1 if
						// the node has no lines child.
						int linesIndex = -1;

						// Header pass. Each child is matched on its lower-cased name, and names
						// not listed are ignored. A repeated element overwrites the value set by
						// an earlier one.
						for (int i = 0; i < node.ChildNodes.Count; i++)
						{
							System.Xml.XmlNode detail = node.ChildNodes[i];

							switch (detail.Name.ToLower())
							{
								case "docno":
									// Empty text is rejected, but the check only runs when a docNo
									// element is present at all.
									if (detail.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Document Number is required.");
									}

									if (detail.InnerText.Length > 50)
									{
										throw new InvalidUserOperationException("The max length for document number is 50.");
									}

									journalEntry.DocumentNumber = detail.InnerText;
									// ExistingJE records whether the given number is already in
									// use. It is checked after the header totals to decide whether
									// a new document number must be generated.
									journalEntry.ExistingJE = JournalEntries.GetDetails(journalEntry.DocumentNumber, ref connection, ref transaction);

									break;
								case "docdate":
									if (detail.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Document Date is required.");
									}
									DateTime dtDate = MapDate(detail.InnerText);
									// Text that does not parse is rejected. The round trip through
									// the short date string drops the time of day.
									journalEntry.DocumentDate = Convert.ToDateTime(dtDate.ToShortDateString());
									break;
								case "comment":
									if (detail.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Comment is required.");
									}

									if (detail.InnerText.Length > 400)
									{
										throw new InvalidUserOperationException("The max length for comment is 200.");
									}

									journalEntry.Comment = detail.InnerText;
									break;

								case "currencycode":
									// Text longer than three characters is rejected before any
									// currency lookup is attempted, in every edition.
									if (detail.InnerText.Length > 3)
									{
										throw new InvalidUserOperationException("The max length for currency code is 3.");
									}

									// Only ENT and PRE editions look the currency up. Other
									// editions always use the home currency.
									if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
									{
										journalEntry.CurrencyCode = Currencies.CheckIfCurrencyExists(detail.InnerText, ref connection, ref transaction);
									}
									else
									{
										journalEntry.CurrencyCode = NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode;
									}

									break;
								case "exchangerate":
									// Text that does not parse is rejected.
									// Blank text instead falls back to a rate lookup, which uses
									// CurrencyCode and DocumentDate. Those values are only set if
									// their elements come before exchangerate in the node.
									if (!string.IsNullOrWhiteSpace(detail.InnerText)) exchangeRate = MapDecimal(detail.InnerText, "Exchange Rate");
									if (string.IsNullOrWhiteSpace(detail.InnerText))
									{
										exchangeRate = Common.GetExchangeRate(journalEntry.CurrencyCode, NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode, journalEntry.DocumentDate, ref connection, ref transaction);
									}
									break;
								case "totaldebits":
									if (detail.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Total Debits is required.");
									}

									// decimal.TryParse sets its out value to 0 on failure.
									// Non-numeric text therefore becomes a total of 0 rather than
									// an error.
									decimal.TryParse(detail.InnerText, out debits);
									break;
								case "totalcredits":
									if (detail.InnerText.Length == 0)
									{
										throw new InvalidUserOperationException("Total Credits is required.");
									}

									// Same rule as total debits: unparsable text gives 0, and only
									// empty text is rejected.
									decimal.TryParse(detail.InnerText, out credits);
									break;
								case "profitcentertemplate":
									if (detail.InnerText.Length > 30)
									{
										throw new InvalidUserOperationException("The max length for profit center template is 30.");
									}
									// Empty text is allowed and leaves ProfitCenterTemplate unset,
									// so the later check sets UseCenterTemplate to false.
									if (detail.InnerText.Length > 0)
									{
										journalEntry.ProfitCenterTemplate = NorreLio.Integration.GL.ProfitCenterTemplates.GetDetails(detail.InnerText, ref connection, ref transaction);
										journalEntry.UseCenterTemplate = journalEntry.ProfitCenterTemplate.Exists;
									}
									break;
								case "lines":
									// Only the position is stored here. The lines are read after
									// the header loop, so currency, date and rate are known before
									// any line is processed, whatever order the header children
									// appear in.
									linesIndex = i;
									break;

							}


						}

						// UseCenterTemplate is set again here so that it is false when no template
						// element was given.
						if (journalEntry.ProfitCenterTemplate != null)
						{
							journalEntry.UseCenterTemplate = journalEntry.ProfitCenterTemplate.Exists;

							// An existing but inactive template rejects the whole entry, even when
							// no line asks for an allocation.
							if (journalEntry.ProfitCenterTemplate.InActive)
							{
								throw new InvalidUserOperationException("The profit center template specified is inactive and allocations cannot be made using the template. Please activate the template and try again.");
							}
						}
						else
						{
							journalEntry.UseCenterTemplate = false;
						}


						// The comment is checked again here because the header-pass check only
						// runs when a comment element is present.
						if (journalEntry.Comment.Length == 0)
						{
							throw new InvalidUserOperationException("The document comment is required when processing a journal entry.");
						}

						// The home currency starts as the system variable. In ENT and PRE editions
						// it is replaced by the value from _currencyFormat. This local value, not
						// the system variable, decides IsForeign and each line's currency defaults
						// below.
						string homeCurrencyCode = NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode;
						if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
						{
							homeCurrencyCode = _currencyFormat.ReturnHomeCurrencyCode();
						}
						// The BUS edition rejects any entry whose currency is not the home
						// currency.
						if (Common.Edition == DatabaseEdition.BUS && journalEntry.CurrencyCode != homeCurrencyCode)
						{
							throw new InvalidUserOperationException("Zaltetro Accounting Business doesn't support multi currency.");
						}

						// Set the foreign indicator  
						journalEntry.IsForeign = journalEntry.CurrencyCode != homeCurrencyCode;

						// Convert total debits and credits to foreign, if foreign
						if (!journalEntry.IsForeign)
						{
							// For a home-currency entry, any parsed exchange rate is discarded.
							// The foreign totals are zero because the amounts are already in home
							// currency.
							journalEntry.ExchangeRate = 1;
							journalEntry.TotalDebits = debits;
							journalEntry.TotalCredits = credits;
							journalEntry.TotalDebitsF = 0;
							journalEntry.TotalCreditsF = 0;
						}
						else
						{
							journalEntry.ExchangeRate = exchangeRate;
							// Foreign header totals are entered in the foreign currency and
							// multiplied by the rate to get home amounts. For example, debits of
							// 100 at a rate of 1.5 give TotalDebits 150 and TotalDebitsF 100.
							journalEntry.TotalDebits = debits * exchangeRate;  // Foreign to home
							journalEntry.TotalCredits = credits * exchangeRate;
							journalEntry.TotalDebitsF = debits;
							journalEntry.TotalCreditsF = credits;
						}

						// Ensure the total debits and credits match
						if (debits != credits)
						{
							throw new InvalidUserOperationException("Journal Total does not match.");
						}

						// If the document number is already in use and reloading it returns the
						// same number, the entry is given a freshly generated JE number instead.
						if (journalEntry.ExistingJE != null)
						{
							string strNumber = journalEntry.DocumentNumber;
							JournalEntry existingJE = this.LoadDocument(strNumber);
							long lngNumber = 0;
							if (strNumber == existingJE.DocumentNumber)
							{
								// GenerateDocumentNumber supplies the replacement string. Lines
								// read later that have no reference take this new number.
								string strDocumentNumber = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.JE, out lngNumber);
								journalEntry.DocumentNumber = strDocumentNumber;
							}

						}

						// linesTotalDebits and linesTotalCredits gather the debit and credit of GL
						// lines only, as they are parsed.
						decimal linesTotalDebits = 0;
						decimal linesTotalCredits = 0;
						// glAccount, cust and vend are declared outside the line loop. They are
						// set in the account pass and read by the currency, apply and tax steps of
						// the same line.
						GL.Account glAccount = null;
						AR.Customer cust = null;
						AP.Vendor vend = null;


						// If more than one lines element is present, only the last one is read,
						// since linesIndex is overwritten.
						for (int j = 0; j < node.ChildNodes[linesIndex].ChildNodes.Count; j++)
						{
							// Each child of the lines element is one journal line.
							System.Xml.XmlNode line = node.ChildNodes[linesIndex].ChildNodes[j];
							NorreLio.Integration.GL.JournalEntryLine journalLine = new NorreLio.Integration.GL.JournalEntryLine();
							decimal lineDebit = 0;
							decimal lineCredit = 0;
							// GLAccountNumber starts as an empty Account. Later reads of its
							// GLNumber therefore have an object even when the line has no
							// glaccountnumber element.
							journalLine.GLAccountNumber = new Account();

							// The module is read in its own pass first, so the account lookup
							// below knows which ledger to search whatever order the line's
							// elements appear in.
							for (int m = 0; m < line.ChildNodes.Count; m++)
							{
								System.Xml.XmlNode lineDetail = line.ChildNodes[m];
								string type = lineDetail.Name.ToLower();
								switch (type)
								{
									case "module":
										if (lineDetail.InnerText.Length == 0)
										{
											throw new InvalidUserOperationException("Module is required.");
										}
										journalLine.Module = lineDetail.InnerText;
										// This compares against the system home code. An entry in
										// any other currency may only carry GL lines, which is why
										// foreign amounts are later converted at the header rate
										// alone.
										if (journalEntry.CurrencyCode != NorreLio.Classes.mSystemVariables.PL_HomeCurrencyCode)
										{
											if (journalLine.Module != "GL")
											{
												throw new InvalidUserOperationException("Foreign Currency and rate are not valid for AP/AR module. Line number: " + journalLine.LineNumber + ".");
											}
										}
										break;
								}

							}
							// Holds the position of the line's profitCenters child. It stays -1
							// when there is none, and the allocation catch relies on that value.
							int accountIndex = -1;
							for (int i = 0; i < line.ChildNodes.Count; i++)
							{
								System.Xml.XmlNode lineDetail = line.ChildNodes[i];
								switch (lineDetail.Name.ToLower())
								{
									case "lineno":
										if (lineDetail.InnerText.Length == 0)
										{
											throw new InvalidUserOperationException("Line Number is required.");
										}
										// Convert.ToInt32 throws on non-numeric text, and the
										// entry is then recorded as invalid.
										journalLine.LineNumber = lineDetail.InnerText.Length > 0 ? Convert.ToInt32(lineDetail.InnerText) : 0;
										break;
									case "accountnumber":
										// A present but empty accountnumber rejects the line.
										// Which table is searched depends on the module read in
										// the first pass. A module other than GL, AR or AP, or no
										// module at all, ends in the module error.
										if (lineDetail.InnerText.Length > 0)
										{
											string strJELineAccountNumber = lineDetail.InnerText;

											if (journalLine.Module != string.Empty && journalLine.Module.Length > 0 && journalLine.Module == "GL")
											{
												glAccount = NorreLio.Integration.GL.Accounts.GetDetails(strJELineAccountNumber, ref connection, ref transaction);
												if (!glAccount.Exists)
												{
													throw new InvalidUserOperationException("The specified account number does not exist.");
												}

												if (glAccount.InActive)
												{
													throw new InvalidUserOperationException("The specified account number is not active.");
												}

												journalLine.Account = glAccount;
												// The line's account class is derived from the
												// document date, the start of the current year and
												// the GL number. GL tax lookups later use it.
												journalLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, mSysVariables.dteCurrentYearBegan, journalLine.Account.GLNumber, ref connection, ref transaction);
											}
											else if (journalLine.Module != string.Empty && journalLine.Module.Length > 0 && journalLine.Module == "AR")
											{
												cust = NorreLio.Integration.AR.Customers.GetDetails(strJELineAccountNumber, ref connection, ref transaction);
												if (!cust.Exists)
												{
													throw new InvalidUserOperationException("The specified account number does not exist.");
												}

												if (cust.InActive)
												{
													throw new InvalidUserOperationException("The specified account number is not active.");
												}
												journalLine.ARAccount = cust;
												// For AR lines the customer's CustName is the
												// identifier passed when setting the line's account
												// class.
												journalLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, mSysVariables.dteCurrentYearBegan, journalLine.ARAccount.CustName, ref connection, ref transaction);
											}
											else if (journalLine.Module != string.Empty && journalLine.Module.Length > 0 && journalLine.Module == "AP")
											{
												vend = NorreLio.Integration.AP.Vendors.GetDetails(strJELineAccountNumber, ref connection, ref transaction);
												if (!vend.Exists)
												{
													throw new InvalidUserOperationException("The specified account number does not exist.");
												}

												if (vend.InActive)
												{
													throw new InvalidUserOperationException("The specified account number is not active.");
												}
												journalLine.APAccount = vend;
												// AP lines pass the vendor's CustName in the same
												// way.
												journalLine.LineAccountClass = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, mSysVariables.dteCurrentYearBegan, journalLine.APAccount.CustName, ref connection, ref transaction);
											}
											else
											{
												throw new InvalidUserOperationException("Please enter valid module (GL , AR or AP type) .");
											}
										}
										else
										{
											throw new InvalidUserOperationException("Account Number for line " + journalLine.LineNumber + " is required.");
										}
										break;
									case "department":
										// Outside ENT and PRE editions the department element is
										// ignored completely, including its length check.
										if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
										{
											if (lineDetail.InnerText.Length > 50)
											{
												throw new InvalidUserOperationException("The max length for department is 50.");
											}
											journalLine.Department = Departments.GetDepartmentID(lineDetail.InnerText, ref connection, ref transaction);
										}
										break;
									case "reference":
										if (lineDetail.InnerText.Length > 200)
										{
											throw new InvalidUserOperationException("The max length for reference is 200.");
										}
										journalLine.Reference = lineDetail.InnerText;
										break;
									case "linecomment":
										if (lineDetail.InnerText.Length > 200)
										{
											throw new InvalidUserOperationException("The max length for line comment is 200.");
										}
										// An empty linecomment falls back to the header comment,
										// so every line read this way has a comment.
										if (lineDetail.InnerText.Length == 0)
										{
											journalLine.LineComment = journalEntry.Comment;
										}
										else
										{
											journalLine.LineComment = lineDetail.InnerText;
										}
										break;
									case "debit":
										// Debit text must not be empty when the element is
										// present. Non-numeric text silently becomes 0 through
										// TryParse. Debits on AR and AP lines are parsed but not
										// added to the running total.
										if (lineDetail.InnerText.Length == 0)
										{
											throw new InvalidUserOperationException("Debit Amount is required.");
										}

										// Only GL lines add to the running totals. AR and AP
										// amounts come from their apply documents.
										if (decimal.TryParse(lineDetail.InnerText, out lineDebit))
										{
											if (journalLine.Module == "GL")
											{
												linesTotalDebits += lineDebit;
											}
										}
										break;
									case "credit":
										// Unlike debit, credit has no required-text check. Empty
										// or non-numeric text simply gives 0.
										if (decimal.TryParse(lineDetail.InnerText, out lineCredit))
										{
											if (journalLine.Module == "GL")
											{
												linesTotalCredits += lineCredit;
											}
										}
										break;
									case "glaccountnumber"://GLCONTRAACC NODE
										// The contra account is optional at this point. For AR and
										// AP lines, an empty glaccountnumber element is rejected
										// in the third pass.
										if (lineDetail.InnerText.Length > 0)
										{
											string strGLContraAccAccountNumber = lineDetail.InnerText;

											// glAccount is reused here. After this pass it holds
											// whichever of the line account or the contra account
											// was read last.
											glAccount = NorreLio.Integration.GL.Accounts.GetDetails(strGLContraAccAccountNumber, ref connection, ref transaction);
											if (!glAccount.Exists)
											{
												throw new InvalidUserOperationException("The specified GLContraAcc account number does not exist.");
											}

											if (glAccount.InActive)
											{
												throw new InvalidUserOperationException("The specified GLContraAcc account number is not active.");
											}

											journalLine.GLAccountNumber = glAccount;
											// The contra account's class is stored separately from
											// the line account's class. The GL tax-list lookups
											// need both.
											journalLine.LineAccountClassContra = NorreLio.Integration.GL.Accounts.SetAccountClassForLine(journalEntry.DocumentDate, mSysVariables.dteCurrentYearBegan, journalLine.GLAccountNumber.GLNumber, ref connection, ref transaction);

										}
										break;
									// Only positive values are kept. Zero or negative text leaves
									// LineAmountEXCL unchanged.
									case "amountexcl":
										decimal amountExcl = 0;
										if (lineDetail.InnerText.Length > 0)
										{
											// Convert.ToDecimal throws on non-numeric text, which
											// makes the entry invalid. This differs from debit and
											// credit, where bad text becomes 0.
											amountExcl = Convert.ToDecimal(lineDetail.InnerText);
											if (amountExcl > 0)
											{
												journalLine.LineAmountEXCL = amountExcl;
											}
										}
										break;

									case "taxamount":
										if (lineDetail.InnerText.Length > 0)
										{
											// Any value, including a negative one, is kept here.
											// Tax calculation further down may replace it.
											journalLine.LineTaxAmount = Convert.ToDecimal(lineDetail.InnerText);
										}
										break;
									case "profitcenters":
										// Only the position is recorded. The allocation block
										// reads this child after tax has been worked out.
										accountIndex = i;
										break;
								}
							}
							// PROCESSING - Setting defaults
							if (journalLine.Module == "AR" || journalLine.Module == "AP")
							{
								if (journalLine.Module == "AR")
								{
									if (cust.CurrencyCode != homeCurrencyCode)
									{
										journalLine.LineCurrencyCode = cust.CurrencyCode;
									}
								}
								else if (journalLine.Module == "AP")
								{
									if (vend.CurrencyCode != homeCurrencyCode)
									{
										journalLine.LineCurrencyCode = vend.CurrencyCode;
									}
								}
							}
							else
							{
								journalLine.LineCurrencyCode = homeCurrencyCode;
							}
							// This third pass runs after the account pass because it needs the
							// module and the cust or vend looked up there.
							for (int i = 0; i < line.ChildNodes.Count; i++)
							{
								System.Xml.XmlNode lineDetail = line.ChildNodes[i];
								switch (lineDetail.Name.ToLower())
								{
									case "glaccountnumber":
										// The check only runs when the element is present but
										// empty. An AR or AP line then needs a contra set earlier,
										// or it is rejected.
										if (lineDetail.InnerText.Length == 0)
										{
											if ((journalLine.Module == "AR" || journalLine.Module == "AP") && (journalLine.GLAccountNumber == null || string.IsNullOrEmpty(journalLine.GLAccountNumber.GLNumber)))
											{
												throw new InvalidUserOperationException("GLContraAcc Number for line " + journalLine.LineNumber + " is required.");
											}
										}
										break;
									case "lineexchangerate":
										// The line rate is stored only for AR and AP lines whose
										// customer or vendor uses a non-home currency. For other
										// lines the text is not read, though the existing rate is
										// still normalised below. Non-numeric text throws.
										if (lineDetail.InnerText.Length > 0)
										{
											if (journalLine.Module == "AR")
											{
												if (cust.CurrencyCode != homeCurrencyCode)
												{
													journalLine.LineCurrencyCode = cust.CurrencyCode;
													journalLine.LineExchangeRate = Convert.ToDecimal(lineDetail.InnerText);
												}
											}
											else if (journalLine.Module == "AP")
											{
												if (vend.CurrencyCode != homeCurrencyCode)
												{
													journalLine.LineCurrencyCode = vend.CurrencyCode;
													journalLine.LineExchangeRate = Convert.ToDecimal(lineDetail.InnerText);
												}
											}
											// A rate of 0 is treated as 1 and a negative rate is
											// made positive. For example, -1.25 becomes 1.25.
											if (journalLine.LineExchangeRate == 0)
											{
												journalLine.LineExchangeRate = 1;
											}
											else if (journalLine.LineExchangeRate < 0)
											{
												journalLine.LineExchangeRate = journalLine.LineExchangeRate * -1;
											}
										}
										break;
									case "taxcode":
										if (lineDetail.InnerText.Length > 0)
										{
											journalLine.TaxCode = lineDetail.InnerText;
										}
										break;
									case "apply":
										if (lineDetail.InnerText.Length > 0)
										{
											// ApplyDoc names the open document that an AR or AP
											// line settles. It is resolved against the ledger
											// further down.
											journalLine.ApplyDoc = lineDetail.InnerText;
										}
										break;
								}
							}

							// A line without a reference takes the document number, which may be
							// the newly generated one.
							if (string.IsNullOrEmpty(journalLine.Reference))
							{
								journalLine.Reference = journalEntry.DocumentNumber;
							}

							// Now convert to foreign
							if (!journalEntry.IsForeign)
							{
								journalLine.Debit = lineDebit;
								journalLine.Credit = lineCredit;
								journalLine.DebitF = 0;
								journalLine.CreditF = 0;
							}
							else
							{

								// Foreign lines are GL lines, which take no line rate, so they
								// convert at the header rate. For example, a debit of 50 at a rate
								// of 2 gives Debit 100 and DebitF 50.
								journalLine.Debit = lineDebit * journalEntry.ExchangeRate; // Foreign to home
								journalLine.Credit = lineCredit * journalEntry.ExchangeRate;
								journalLine.DebitF = lineDebit;
								journalLine.CreditF = lineCredit;
							}

							if (journalLine.Module == "AP" || journalLine.Module == "AR")
							{
								// Only AR and AP lines that picked up a non-home customer or
								// vendor currency get a local amount. A line with neither debit
								// nor credit gets a local amount of 0.
								if (journalLine.LineCurrencyCode != string.Empty && journalLine.LineCurrencyCode != homeCurrencyCode)
								{
									if (journalLine.Debit > 0)
									{
										// The local amount is the already-converted Debit times
										// the line rate, rounded to 2 places. For example, Debit
										// 100 at a rate of 1.2 gives 120.00.
										journalLine.LineLocalAmount = Math.Round(journalLine.Debit * journalLine.LineExchangeRate, 2);
									}
									else if (journalLine.Credit > 0)
									{
										journalLine.LineLocalAmount = Math.Round(journalLine.Credit * journalLine.LineExchangeRate, 2);
									}
									else
									{
										journalLine.LineLocalAmount = 0;
									}
								}

							}

							//Set Apply Docs for AR and AP

							GL.ApplyDocument appDoc = new ApplyDocument();
							if (journalLine.Module == "AR" || journalLine.Module == "AP")
							{
								// AR and AP lines with no apply document keep the debit and credit
								// parsed from the XML.
								if (journalLine.ApplyDoc != string.Empty)
								{
									if (journalLine.Module == "AR")
									{
										// The document is looked up by customer, the customer's
										// currency and document number. A missing result, or one
										// with an empty InvoiceDocID, clears ApplyDoc and rejects
										// the entry.
										appDoc.ExistingApplyDoc = NorreLio.Integration.GL.ApplyDocuments.GetDetailsAR(journalLine.ARAccount.CustName, journalLine.ARAccount.CurrencyCode, journalLine.ApplyDoc, ref connection, ref transaction);
										if (appDoc.ExistingApplyDoc == null || appDoc.ExistingApplyDoc.InvoiceDocID == string.Empty)
										{
											journalLine.ApplyDoc = string.Empty;
											throw new InvalidUserOperationException("Please enter valid apply document number for line " + journalLine.LineNumber + ".");
										}
										journalLine.Apply = appDoc.ExistingApplyDoc;
										appDoc = journalLine.Apply;
										// For a home-currency document every amount is
										// AmountorCredits at a rate of 1. For a foreign document,
										// AmountForDebit is the document-currency amount and
										// AmountorCredits is the local amount, at the document's
										// own rate.
										GL.VendorApplyList applyListItem = new GL.VendorApplyList();
										applyListItem.Number = appDoc.CustName;
										applyListItem.Name = appDoc.CustDesc;
										applyListItem.Date = appDoc.JournalDate;
										applyListItem.Document = appDoc.InvoiceDocID;
										applyListItem.Reference = appDoc.InvDeptNumber;

										if (!appDoc.IsForeign)
										{
											applyListItem.Amount = appDoc.AmountorCredits;
											applyListItem.Exchange = 1;
											applyListItem.LocalAmount = appDoc.AmountorCredits;

											applyListItem.AmountEXCLCurrency = appDoc.AmountorCredits;
											applyListItem.LocalAmountEXCLCurrency = appDoc.AmountorCredits;
											applyListItem.OriginalAmount = appDoc.AmountorCredits;

										}
										else
										{
											applyListItem.Amount = appDoc.AmountForDebit;
											applyListItem.Exchange = appDoc.Exchange;
											applyListItem.LocalAmount = appDoc.AmountorCredits;

											applyListItem.AmountEXCLCurrency = appDoc.AmountForDebit;
											applyListItem.LocalAmountEXCLCurrency = appDoc.AmountorCredits;
											applyListItem.OriginalAmount = appDoc.AmountForDebit;

										}

										GL.VendorApplyListFinal finalApp = new GL.VendorApplyListFinal();
										finalApp.Number = applyListItem.Number;
										finalApp.Name = applyListItem.Name;
										finalApp.Date = applyListItem.Date;
										finalApp.Document = applyListItem.Document;
										finalApp.Reference = applyListItem.Reference;

										// amount is the document-currency figure for foreign
										// documents and the home figure otherwise. Which side the
										// line posts to depends on its sign and the document
										// number.
										decimal amount = applyListItem.AmountEXCLCurrency;

										// The document has no foreign amount left but still has a
										// local amount. In that case only the local amount is
										// carried over, with its sign flipped. For example, -50
										// becomes LocalAmount 50 with CreditFlag set.
										if (amount == 0 && applyListItem.LocalAmountEXCLCurrency != 0)
										{
											finalApp.Debit = 0;
											finalApp.Credit = 0;
											finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency * -1;
											finalApp.OriginalAmount = 0;

											if (((applyListItem.LocalAmountEXCLCurrency * (-1))) > 0)
											{
												finalApp.CreditFlag = true;
											}
											else
											{
												finalApp.DebitFlag = true;
											}

										}
										else if (applyListItem.Document.Contains("CN-") || amount < 0)
										{
											finalApp.Debit = (amount) * (-1);
											finalApp.Credit = 0.0M;
											finalApp.OriginalAmount = finalApp.Debit;
											finalApp.DebitFlag = true;

											// This is reached only for a CN- document whose amount
											// and local amount are both zero. Such a document gets
											// both flags.
											if (amount == 0)
											{
												finalApp.CreditFlag = true;
											}

										}
										else
										{
											// Any other AR document is applied on the credit side
											// at its full outstanding amount.
											finalApp.Debit = 0.0M;
											finalApp.Credit = amount;
											finalApp.OriginalAmount = finalApp.Credit;
											finalApp.CreditFlag = true;

											// A zero-amount document that also has no local amount
											// gets both flags, matching the debit-side case.
											if (amount == 0)
											{
												finalApp.DebitFlag = true;
											}
										}
										// For foreign customers, the local amount is always stored
										// as a positive figure, whatever the sign of the
										// document's local balance.
										if (journalLine.ARAccount.CurrencyCode != homeCurrencyCode)
										{
											finalApp.Currency = journalLine.ARAccount.CurrencyCode;
											finalApp.Exchange = applyListItem.Exchange;
											if (finalApp.Debit != 0 || finalApp.Credit != 0)
											{
												if (applyListItem.LocalAmountEXCLCurrency < 0)
												{
													finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency * -1;
												}
												else
												{
													finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency;
												}
											}

										}

										// The apply document's figures replace the debit and
										// credit parsed from the XML for this line.
										journalLine.ApplyDoc = finalApp.Document;
										journalLine.Debit = finalApp.Debit;
										journalLine.Credit = finalApp.Credit;

										// For foreign customers the currency, rate and local
										// amount all come from the apply document. They override
										// whatever the lineexchangerate element and the earlier
										// local-amount calculation set.
										if (journalLine.ARAccount.CurrencyCode != homeCurrencyCode)
										{
											journalLine.LineCurrencyCode = finalApp.Currency;
											journalLine.LineExchangeRate = finalApp.Exchange;
											journalLine.LineLocalAmount = finalApp.LocalAmount;
										}



										// When both sides are zero, both flags are set so the line
										// is treated as applying in either direction.
										if (finalApp.Debit == 0 && finalApp.Credit == 0)
										{
											journalLine.DebitFlag = true;
											journalLine.CreditFlag = true;

										}
										else if (journalLine.Debit > 0)
										{
											journalLine.DebitFlag = true;
										}
										else if (journalLine.Credit > 0)
										{
											journalLine.CreditFlag = true;
										}

										// The line keeps the final apply record built above, with
										// its side flags and amounts.
										journalLine.OJEAppliedList = new GL.VendorApplyListFinal();
										journalLine.OJEAppliedList = finalApp;
									}
									else if (journalLine.Module == "AP")
									{
										// AP documents are looked up with the vendor's CustName
										// and currency. A missing result rejects the entry in the
										// same way as AR.
										appDoc.ExistingApplyDoc = NorreLio.Integration.GL.ApplyDocuments.GetDetailsAP(journalLine.APAccount.CustName, journalLine.APAccount.CurrencyCode, journalLine.ApplyDoc, ref connection, ref transaction);
										if (appDoc.ExistingApplyDoc == null || appDoc.ExistingApplyDoc.InvoiceDocID == string.Empty)
										{
											journalLine.ApplyDoc = string.Empty;
											throw new InvalidUserOperationException("Please enter valid apply document number for line " + journalLine.LineNumber + ".");
										}
										journalLine.Apply = appDoc.ExistingApplyDoc;
										appDoc = journalLine.Apply;

										GL.VendorApplyList applyListItem = new GL.VendorApplyList();
										applyListItem.Number = appDoc.CustName;
										applyListItem.Name = appDoc.CustDesc;
										applyListItem.Date = appDoc.JournalDate;
										applyListItem.Document = appDoc.InvoiceDocID;
										applyListItem.Reference = appDoc.InvDeptNumber;
										if (!appDoc.IsForeign)
										{
											applyListItem.Amount = appDoc.AmountorCredits;
											applyListItem.Exchange = 1;
											applyListItem.LocalAmount = appDoc.AmountorCredits;

											applyListItem.AmountEXCLCurrency = appDoc.AmountorCredits;
											applyListItem.LocalAmountEXCLCurrency = appDoc.AmountorCredits;

											applyListItem.OriginalAmount = appDoc.AmountorCredits;

										}
										else
										{
											applyListItem.Amount = appDoc.AmountForDebit;
											applyListItem.Exchange = appDoc.Exchange;
											applyListItem.LocalAmount = appDoc.AmountorCredits;

											applyListItem.AmountEXCLCurrency = appDoc.AmountForDebit;
											applyListItem.LocalAmountEXCLCurrency = appDoc.AmountorCredits;

											applyListItem.OriginalAmount = appDoc.AmountForDebit;

										}

										GL.VendorApplyListFinal finalApp = new GL.VendorApplyListFinal();
										finalApp.Number = applyListItem.Number;
										finalApp.Name = applyListItem.Name;
										finalApp.Date = applyListItem.Date;
										finalApp.Document = applyListItem.Document;
										finalApp.Reference = applyListItem.Reference;

										decimal amount = applyListItem.AmountEXCLCurrency;

										// This is the AP counterpart of the AR rule, with the flag
										// sides reversed: a positive flipped local amount sets
										// DebitFlag.
										if (amount == 0 && applyListItem.LocalAmountEXCLCurrency != 0)
										{
											finalApp.Debit = 0;
											finalApp.Credit = 0;
											finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency * -1;
											finalApp.OriginalAmount = 0;

											if (((applyListItem.LocalAmountEXCLCurrency * (-1))) > 0)
											{
												finalApp.DebitFlag = true;
											}
											else
											{
												finalApp.CreditFlag = true;
											}
										}
										else if (applyListItem.Document.Contains("DN-") || amount < 0)
										{
											finalApp.Debit = 0.0M;
											finalApp.Credit = amount * -1;
											finalApp.OriginalAmount = finalApp.Credit;
											finalApp.CreditFlag = true;

											if (amount == 0)
											{
												finalApp.DebitFlag = true;
											}
										}
										else
										{
											// Any other AP document is applied on the debit side
											// at its full outstanding amount.
											finalApp.Debit = amount;
											finalApp.Credit = 0.0M;
											finalApp.OriginalAmount = finalApp.Debit;
											finalApp.DebitFlag = true;
											if (amount == 0)
											{
												finalApp.CreditFlag = true;
											}
										}
										// As with AR, the currency, rate and local amount of a
										// foreign vendor replace the values set earlier for this
										// line.
										if (journalLine.APAccount.CurrencyCode != homeCurrencyCode)
										{
											finalApp.Currency = journalLine.APAccount.CurrencyCode;
											finalApp.Exchange = applyListItem.Exchange;
											if (finalApp.Debit != 0 || finalApp.Credit != 0)
											{
												if (applyListItem.LocalAmountEXCLCurrency < 0)
												{
													finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency * -1;
												}
												else
												{
													finalApp.LocalAmount = applyListItem.LocalAmountEXCLCurrency;
												}
											}

										}

										journalLine.ApplyDoc = finalApp.Document;
										journalLine.Debit = finalApp.Debit;
										journalLine.Credit = finalApp.Credit;

										if (journalLine.APAccount.CurrencyCode != homeCurrencyCode)
										{
											journalLine.LineCurrencyCode = finalApp.Currency;
											journalLine.LineExchangeRate = finalApp.Exchange;
											journalLine.LineLocalAmount = finalApp.LocalAmount;
										}

										if (finalApp.Debit == 0 && finalApp.Credit == 0)
										{
											journalLine.DebitFlag = true;
											journalLine.CreditFlag = true;
										}
										else if (journalLine.Debit > 0)
										{
											journalLine.DebitFlag = true;
										}
										else if (journalLine.Credit > 0)
										{
											journalLine.CreditFlag = true;
										}

										journalLine.OJEAppliedList = new GL.VendorApplyListFinal();
										journalLine.OJEAppliedList = finalApp;
									}
								}
							}

							//Calculate from the Tax Code

							if (journalLine.TaxCode.Length > 0)
							{

								if (journalLine.Module == "AR")
								{
									// The output-type tax codes are loaded with the connection
									// only, without the transaction.
									NorreLio.Classes.clTaxCodes taxCodeCollection = new NorreLio.Classes.clTaxCodes(modTxFunctions.PL_TaxType.OUTPUTTYPE, ref connection);
									NorreLio.Classes.clTaxExemptions custExemptions = new NorreLio.Classes.clTaxExemptions();
									NorreLio.Classes.clTaxExemptions taxExclusions = new NorreLio.Classes.clTaxExemptions();

									List<LineTaxCodes> taxCodeList = new List<LineTaxCodes>();
									// "<None>" is always accepted as a tax code and means the line
									// is excluded from VAT.
									taxCodeList.Add(new LineTaxCodes() { Code = "<None>", Description = "Exclude VAT Transaction" });

									// taxCodeListCheck holds the codes the line's tax code is
									// matched against. A code is added only if it validates for
									// this customer and passes the rate test below.
									List<string> taxCodeListCheck = new List<string>();

									// The customer's exemptions are added when the string is
									// non-empty. They then go into every clTaxLine built for this
									// line, so they affect which codes count as valid.
									string strCustExemptions = JournalEntries.GetCustomerExExemptions(journalLine.ARAccount.CustName, ref connection, ref transaction);

									if (strCustExemptions != string.Empty)
									{
										custExemptions.Add(strCustExemptions);
									}

									for (int i = 0; i <= taxCodeCollection.Count - 1; i++)
									{
										// Each collection code is tried on its own clTaxLine. A
										// code that sets LineNotValid is left out. The indexer's
										// first element supplies the rate checked next.
										NorreLio.Classes.clTaxLine taxCodeLine = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref custExemptions, ref taxExclusions);
										taxCodeLine.InputTaxCode = taxCodeCollection[i].Code;
										if (!taxCodeLine.LineNotValid)
										{
											// Only codes whose first rate is tax-inclusive, or
											// zero-rated, are offered as valid for the line.
											if (taxCodeLine[0].Included || taxCodeLine[0].TotalRate == 0)
											{
												taxCodeList.Add(new LineTaxCodes() { Code = taxCodeCollection[i].Code, Description = taxCodeCollection[i].Description });

												taxCodeListCheck.Add(taxCodeCollection[i].Code);
											}
										}
									}
									if (journalLine.TaxCode != "<None>")
									{
										// The match uses Contains, so any listed code that
										// contains the given text as a substring is accepted.
										var matchingTaxCode = taxCodeListCheck.Where(x => x.Contains(journalLine.TaxCode)).FirstOrDefault();
										if (matchingTaxCode == null || matchingTaxCode == string.Empty)
										{
											throw new InvalidUserOperationException("Please enter valid tax code for line " + journalLine.LineNumber + ".");
										}
										// AR lines are marked as output tax whenever a real code
										// matches.
										journalLine.LineTaxType = (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstOutput;

										// A new clTaxLine is set to the tax code text exactly as
										// given, and the line's amount is fed into it.
										NorreLio.Classes.clTaxLine taxCodeLine1 = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref custExemptions, ref taxExclusions);
										taxCodeLine1.InputTaxCode = journalLine.TaxCode;
										journalLine.TaxObject = taxCodeLine1;
										// The tax base is the local amount only when both debit
										// and credit are zero. Otherwise it is the debit, or
										// failing that the credit.
										if (journalLine.Debit == 0 && journalLine.Credit == 0 && journalLine.LineLocalAmount != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.LineLocalAmount;
										}
										else if (journalLine.Debit != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.Debit;
										}
										else if (journalLine.Credit != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.Credit;
										}

										// If the code does not validate for this amount, the tax
										// fields keep whatever amountexcl and taxamount supplied.
										if (!taxCodeLine1.LineNotValid)
										{
											decimal amountInclusive = taxCodeLine1.ReturnTotal();
											decimal taxAmount = taxCodeLine1.ReturnTotalTax();

											// The amount given is treated as tax-inclusive. For
											// example, 115 with tax of 15 gives an exclusive
											// amount of 100.
											journalLine.LineAmountEXCL = amountInclusive - taxAmount;
											journalLine.LineTaxAmount = taxAmount;
											journalLine.LineTaxTotal = amountInclusive;

										}

										journalLine.TaxObject = taxCodeLine1;
									}

								}
								else if (journalLine.Module == "AP")
								{
									// The AP branch follows the AR steps, but loads input-type
									// codes, uses the vendor's exemptions and marks the line as
									// input tax.
									NorreLio.Classes.clTaxCodes taxCodeCollection = new NorreLio.Classes.clTaxCodes(modTxFunctions.PL_TaxType.INPUTTYPE, ref connection);
									NorreLio.Classes.clTaxExemptions vendorExemptions = new NorreLio.Classes.clTaxExemptions();
									NorreLio.Classes.clTaxExemptions taxExclusions = new NorreLio.Classes.clTaxExemptions();

									List<LineTaxCodes> taxCodeList = new List<LineTaxCodes>();
									taxCodeList.Add(new LineTaxCodes() { Code = "<None>", Description = "Exclude VAT Transaction" });

									List<string> taxCodeListCheck = new List<string>();

									// Vendor exemptions are fetched by the vendor's CustName and
									// added only when the string is non-empty.
									string strVendorExemptions = JournalEntries.GetVendorExExemptions(journalLine.APAccount.CustName, ref connection, ref transaction);

									if (strVendorExemptions != string.Empty)
									{
										vendorExemptions.Add(strVendorExemptions);
									}

									for (int i = 0; i <= taxCodeCollection.Count - 1; i++)
									{
										NorreLio.Classes.clTaxLine taxCodeLine = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref vendorExemptions, ref taxExclusions);
										taxCodeLine.InputTaxCode = taxCodeCollection[i].Code;
										if (!taxCodeLine.LineNotValid)
										{
											if (taxCodeLine[0].Included || taxCodeLine[0].TotalRate == 0)
											{
												taxCodeList.Add(new LineTaxCodes() { Code = taxCodeCollection[i].Code, Description = taxCodeCollection[i].Description });

												taxCodeListCheck.Add(taxCodeCollection[i].Code);
											}
										}
									}
									if (journalLine.TaxCode != "<None>")
									{
										var matchingTaxCode = taxCodeListCheck.Where(x => x.Contains(journalLine.TaxCode)).FirstOrDefault();
										if (matchingTaxCode == null || matchingTaxCode == string.Empty)
										{
											throw new InvalidUserOperationException("Please enter valid tax code for line " + journalLine.LineNumber + ".");
										}
										journalLine.LineTaxType = (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstInput;

										NorreLio.Classes.clTaxLine taxCodeLine1 = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref vendorExemptions, ref taxExclusions);
										taxCodeLine1.InputTaxCode = journalLine.TaxCode;
										journalLine.TaxObject = taxCodeLine1;
										// The same rule for the amount to tax applies as for AR:
										// the local amount only when debit and credit are both
										// zero.
										if (journalLine.Debit == 0 && journalLine.Credit == 0 && journalLine.LineLocalAmount != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.LineLocalAmount;
										}
										else if (journalLine.Debit != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.Debit;
										}
										else if (journalLine.Credit != 0)
										{
											taxCodeLine1.InputLineAmount = journalLine.Credit;
										}

										if (!taxCodeLine1.LineNotValid)
										{
											decimal amountInclusive = taxCodeLine1.ReturnTotal();
											decimal taxAmount = taxCodeLine1.ReturnTotalTax();

											// As on AR lines, the amount given counts as
											// tax-inclusive, so the exclusive part is the total
											// less the tax.
											journalLine.LineAmountEXCL = amountInclusive - taxAmount;
											journalLine.LineTaxAmount = taxAmount;
											journalLine.LineTaxTotal = amountInclusive;

										}

										journalLine.TaxObject = taxCodeLine1;
									}
								}
								else if (journalLine.Module == "GL")
								{
									string taxCodeName = string.Empty;
									int taxModule = 0;
									GL.TaxDef taxDef = new GL.TaxDef();
									// Which tax list applies to a GL line is decided by the
									// account class and both the line account and the contra
									// account.
									taxDef = JournalEntries.GetTaxForGL(journalLine.LineAccountClass, journalLine.Account.GLNumber, journalLine.GLAccountNumber.GLNumber, ref connection, ref transaction);
									// A TaxModule of 0 means the account pair carries no tax. A
									// non-zero value is one of the two LineTaxType values and
									// selects which code list applies.
									taxCodeName = taxDef.TaxName;
									taxModule = taxDef.TaxModule;

									List<string> taxCodeList1 = new List<string>();
									if (taxModule != 0)
									{
										if (taxModule == (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstInput)
										{
											// The input-side list depends on the tax name and on
											// both account classes. "<None>" is appended so it is
											// always accepted.
											List<LineTaxCodes> taxCodeList = JournalEntries.GetGLTaxCodeListForAP(taxCodeName, journalLine.LineAccountClass, journalLine.LineAccountClassContra, ref connection, ref transaction);
											taxCodeList.Add(new LineTaxCodes() { Code = "<None>", Description = "Exclude VAT Transaction" });
											foreach (var t in taxCodeList)
											{
												taxCodeList1.Add(t.Code);
											}
										}
										else if (taxModule == (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstOutput)
										{
											// The output-side list is built the same way from the
											// AR lookup.
											List<LineTaxCodes> taxCodeList = JournalEntries.GetGLTaxCodeListForAR(taxCodeName, journalLine.LineAccountClass, journalLine.LineAccountClassContra, ref connection, ref transaction);
											taxCodeList.Add(new LineTaxCodes() { Code = "<None>", Description = "Exclude VAT Transaction" });
											foreach (var t in taxCodeList)
											{
												taxCodeList1.Add(t.Code);
											}
										}
									}


									if (taxModule != 0)
									{
										// With "<None>" no matching or calculation happens, and
										// the parsed amount and tax values are kept as they were.
										if (journalLine.TaxCode != "<None>")
										{
											var matchingTaxCode = taxCodeList1.Where(x => x.Contains(journalLine.TaxCode)).FirstOrDefault();
											if (matchingTaxCode == null || matchingTaxCode == string.Empty)
											{
												throw new InvalidUserOperationException("Please enter valid tax code for line " + journalLine.LineNumber + ".");
											}
											// The line's tax type is taken straight from the
											// module returned for the account pair.
											journalLine.LineTaxType = taxModule;

											// Tax on GL lines is only calculated from a positive
											// amountexcl value. Without one, all the tax figures
											// are cleared.
											if (journalLine.LineAmountEXCL > 0)
											{
												if (journalLine.LineTaxType == (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstInput)
												{
													NorreLio.Classes.clTaxCodes taxCodeCollection = new NorreLio.Classes.clTaxCodes(modTxFunctions.PL_TaxType.INPUTTYPE, ref connection);
													NorreLio.Classes.clTaxExemptions custExemptions = new NorreLio.Classes.clTaxExemptions();
													// Both exemption collections are new and left empty,
													// so GL tax is calculated without any customer or
													// vendor exemptions.
													NorreLio.Classes.clTaxExemptions taxExclusions = new NorreLio.Classes.clTaxExemptions();

													NorreLio.Classes.clTaxLine taxCodeLine1 = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref taxExclusions, ref custExemptions);
													taxCodeLine1.InputTaxCode = journalLine.TaxCode;
													journalLine.TaxObject = taxCodeLine1;

													// Unlike AR and AP, GL lines treat LineAmountEXCL as
													// the exclusive base and add tax on top. For
													// example, 100 under a code with a 15% rate would
													// give a tax of 15 and a total of 115.
													taxCodeLine1.InputLineAmount = journalLine.LineAmountEXCL;

													if (!taxCodeLine1.LineNotValid)
													{
														decimal taxAmount = taxCodeLine1.ReturnTotalTax();
														decimal amountInclusive = taxCodeLine1.ReturnTotal();

														journalLine.LineTaxAmount = taxAmount;
														journalLine.LineTaxTotal = amountInclusive;

													}

													journalLine.TaxObject = taxCodeLine1;
												}
												else if (journalLine.LineTaxType == (int)ReturnLineTaxType.LineTaxType.TaxHoldingAccGstOutput)
												{
													NorreLio.Classes.clTaxCodes taxCodeCollection = new NorreLio.Classes.clTaxCodes(modTxFunctions.PL_TaxType.OUTPUTTYPE, ref connection);
													NorreLio.Classes.clTaxExemptions custExemptions = new NorreLio.Classes.clTaxExemptions();
													NorreLio.Classes.clTaxExemptions taxExclusions = new NorreLio.Classes.clTaxExemptions();


													NorreLio.Classes.clTaxLine taxCodeLine1 = new NorreLio.Classes.clTaxLine(ref taxCodeCollection, ref taxExclusions, ref custExemptions);
													taxCodeLine1.InputTaxCode = journalLine.TaxCode;
													journalLine.TaxObject = taxCodeLine1;

													// The output-tax path works the same way, starting
													// from output-type codes.
													taxCodeLine1.InputLineAmount = journalLine.LineAmountEXCL;

													if (!taxCodeLine1.LineNotValid)
													{
														decimal taxAmount = taxCodeLine1.ReturnTotalTax();
														decimal amountInclusive = taxCodeLine1.ReturnTotal();

														journalLine.LineTaxAmount = taxAmount;
														journalLine.LineTaxTotal = amountInclusive;
													}

													journalLine.TaxObject = taxCodeLine1;

												}
											}
											else
											{
												journalLine.LineAmountEXCL = 0;
												journalLine.LineTaxAmount = 0;
												journalLine.LineTaxTotal = 0;
											}

										}
									}
									else if (taxModule == 0)
									{
										// When the account pair has no tax module, any tax code on
										// a GL line rejects the entry.
										if (taxCodeList1 == null || taxCodeList1.Count == 0)
										{
											if (!string.IsNullOrEmpty(journalLine.TaxCode) && journalLine.Module == "GL")
											{
												throw new InvalidUserOperationException("Please remove tax code and other tax related values for line " + journalLine.LineNumber + ". The Tax Code only will apply for VAT control account for GL module.");
											}
										}
									}
								}
							}

							// This is checked on the parsed XML values, after tax has already been
							// calculated.
							if (lineDebit > 0 && lineCredit > 0)
							{
								throw new InvalidUserOperationException("Line " + journalLine.LineNumber + " cannot have debit and credits.");
							}

							// These totals cover only the current line's allocations and start at
							// zero again for every line.
							decimal totalPercentage = 0;
							decimal totalAllocatedAmount = 0;
							int profitCenterCount = 0;

							try
							{
								// Each child of the line's profitCenters element is one
								// allocation. This node path reaches the same line element as
								// line, and the whole block sits inside a try.
								for (int k = 0; k < node.ChildNodes[linesIndex].ChildNodes[j].ChildNodes[accountIndex].ChildNodes.Count; k++)
								{
									System.Xml.XmlNode centerNode = node.ChildNodes[linesIndex].ChildNodes[j].ChildNodes[accountIndex].ChildNodes[k];
									NorreLio.Integration.GL.ProfitCenter centerLine = new NorreLio.Integration.GL.ProfitCenter();
									decimal amount = 0;
									decimal percentage = 0;

									for (int l = 0; l < centerNode.ChildNodes.Count; l++)
									{
										System.Xml.XmlNode cLineDetail = centerNode.ChildNodes[l];
										switch (cLineDetail.Name.ToLower())
										{
											case "name":
												if (cLineDetail.InnerText.Length == 0)
												{
													throw new InvalidUserOperationException("Center Name is required.");
												}
												// The looked-up centre replaces centerLine. Amount
												// and percentage are applied after the inner loop,
												// so the order of name, amount and percentage does
												// not matter.
												centerLine = NorreLio.Integration.GL.ProfitCenters.GetDetails(cLineDetail.InnerText, ref connection, ref transaction);
												break;
											case "amount":
												if (cLineDetail.InnerText.Length == 0)
												{
													throw new InvalidUserOperationException("Amount to be allocated is required.");
												}

												// Unparsable amount text leaves the allocation at 0
												// and adds nothing to the total, instead of raising
												// an error.
												if (decimal.TryParse(cLineDetail.InnerText, out amount))
												{
													totalAllocatedAmount = totalAllocatedAmount + amount;
												}
												break;
											case "percentage":
												if (cLineDetail.InnerText.Length == 0)
												{
													throw new InvalidUserOperationException("Percentage to be allocated is required.");
												}

												// Percentages follow the same rule: bad text counts
												// as 0.
												if (decimal.TryParse(cLineDetail.InnerText, out percentage))
												{
													totalPercentage = totalPercentage + percentage;
												}
												break;
										}
									}
									centerLine.Amount = amount;
									centerLine.Percentage = percentage;

									// The allocation needs a centre name that resolves to a centre
									// with a name.
									if (centerLine.FullName.Length == 0)
									{
										throw new InvalidUserOperationException("Profit Center Name is required.");
									}
									profitCenterCount += 1;
									journalLine.ProfitCenters.Add(centerLine);
								}

								if (profitCenterCount > 0)
								{
									// Allocation percentages may total at most 100. Allocated
									// amounts must equal the line's debit plus credit exactly. For
									// example, a debit of 200 may be split 120 and 80.
									if (totalPercentage > 100)
									{
										throw new InvalidUserOperationException("Cannot allocate more than 100% of the amount.");
									}
									if (totalAllocatedAmount != (lineDebit + lineCredit))
									{
										throw new InvalidUserOperationException("The allocated amount cannot be more than the line total.");
									}
									// LineCenterCount keeps a running count of centres across
									// every line of the entry.
									journalEntry.LineCenterCount += journalLine.ProfitCenters.Count;
								}
							}
							catch (Exception)
							{
								// A line without a profitCenters element indexes with -1 and is
								// ignored here; allocation errors reject the entry.
								if (accountIndex >= 0)
								{
									throw;
								}
							}

							if (journalLine.LineExchangeRate > 1)
							{
								linesTotalDebits *= journalLine.LineExchangeRate;
							}

							// A line is added only after all of its checks pass. Any earlier throw
							// drops this line and marks the whole entry invalid.
							journalEntry.Lines.Add(journalLine);
						}

						decimal totalDebitsNew = 0;
						decimal totalCreditsNew = 0;

						// Rebuilds the entry balance from GL lines only. A line with a contra
						// account also posts to the opposite side: with a tax code it posts the
						// tax amount, and without one it posts the full line amount. For example,
						// a debit of 100 with a contra and no tax adds 100 to both debits and
						// credits.
						foreach (NorreLio.Integration.GL.JournalEntryLine jeline in journalEntry.Lines)
						{
							if (jeline.Module == "GL")
							{
								totalDebitsNew += jeline.Debit;
								totalCreditsNew += jeline.Credit;

								// A non-empty GLNumber on GLAccountNumber means the line named a
								// contra account. Without one, the line counts on one side only.
								if (jeline.GLAccountNumber.GLNumber != string.Empty)
								{
									// With a tax code, the contra side receives only the line's
									// tax amount, on the side opposite the line's debit or credit.
									if (jeline.TaxCode != string.Empty && jeline.TaxCode.Length > 0)
									{
										if (jeline.Debit != 0)
										{
											totalCreditsNew += jeline.LineTaxAmount;
										}
										else
										{
											totalDebitsNew += jeline.LineTaxAmount;
										}
									}
									else
									{
										if (jeline.Debit != 0)
										{
											totalCreditsNew += jeline.Debit;
										}
										else
										{
											totalDebitsNew += jeline.Credit;
										}
									}
								}
							}
						}
						// The rebuilt totals replace the header figures. Those header figures were
						// only used for the earlier equality check and for the header amounts.
						debits = totalDebitsNew;
						credits = totalCreditsNew;


						// Both totals are rounded to 2 places before comparing, so differences
						// below half a cent from rate multiplication do not unbalance the entry.
						debits = Math.Round(debits, 2);
						credits = Math.Round(credits, 2);


						if (debits != credits)
						{
							throw new InvalidUserOperationException("This transaction is unbalanced. You cannot process unbalanced transactions.");
						}

						// Reached only when every header, line, tax and allocation check has
						// passed and the rebuilt totals balance.
						validEntries.Add(journalEntry);
					}
					catch (Exception e)
					{
						// The entry recorded here is the one being built when the exception was
						// raised, and its message becomes the error. The next journalEntry node is
						// read after this.
						journalEntry.ErrorMessage = e.Message;
						// An invalid entry keeps the header values and any lines added before the
						// failure, so it can be reported with its message.
						invalidEntries.Add(journalEntry);
					}
				}
			}
			catch (Exception excep)
			{
				throw excep;
			}
			// Both lists are handed back only after every journalEntry node has been tried.
			invalidJournalEntryList = invalidEntries;
			return validEntries;
		}
		#endregion
	}
}

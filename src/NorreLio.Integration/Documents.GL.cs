/*
 * Serves the general ledger calls of the integration API: each public method takes a setting name
 * and an XML request and returns an XML reply string. Every call sets Common.SettingName and
 * checks licensing and database compatibility, returning their message instead of a reply when
 * either fails. It then throws for the IND and BUS editions and cleans the XML before mapping it.
 * The document calls map the request into valid and invalid objects, process each valid one on the
 * shared connection field, and list valid results before invalid ones; the enquiry calls return
 * the mapper's XML as it is. Each processing method opens the connection when needed and closes it
 * in its finally block, so the connection is reopened for every document.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Xml;
using NorreLio.Classes;
using NorreLio.Integration.GL;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region General Ledger Public Methods

        public string ProcessJournalEntries(string settingName, string xmlString)
        {
            // The setting name is stored on the shared Common state before anything else, ahead of
            // the licensing check and GetSqlConnection.
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                // A licensing or compatibility failure returns the message the check put in
                // returnString, in place of the XML reply.
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                // Edition rejections are thrown rather than written into the reply, and the catch
                // below passes them on to the caller.
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Journal Entries cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Journal Entries cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                // The currency format is built on the new connection before mapping begins.
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                List<JournalEntry> invalidDocs;
                List<JournalEntry> docs = MapJournalEntriesNew(xmlString, DocumentTypes.JE, out invalidDocs);
                // The success attribute holds the placeholder text successCount, which is replaced
                // once every entry has been processed; total counts both valid and invalid
                // entries, and (char)34 is the double quote. For 3 valid entries of which 2 post,
                // plus 1 invalid entry, the header ends as success="2" total="4".
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><journalEntries success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (JournalEntry d in docs)
                {
                    // errorMessage is reassigned by every call and is empty after a success.
                    success = ProcessJournalEntry(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<journalEntry>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</journalEntry>";
                }
                // Entries the mapper rejected follow the processed ones, carrying the mapper's
                // reason and the status Invalid XML.
                foreach (JournalEntry d in invalidDocs)
                {
                    returnString += "<journalEntry>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</journalEntry>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</journalEntries>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessReceiptAndPaymentJournals(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Receipt and Payment Journals cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Receipt and Payment Journals cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(connection);
                // Payments are the purchase side of the cash book and receipts the sales side.
                _taxCodesAP = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.INPUTTYPE, ref connection);
                _taxCodesAR = new NorreLio.Classes.clTaxCodes(NorreLio.Classes.modTxFunctions.PL_TaxType.OUTPUTTYPE, ref connection);
                List<ReceiptAndPaymentJournal> invalidDocs;
                // The receipts and payments mapper is given DocumentTypes.JE, as the journal entry
                // mapper is.
                List<ReceiptAndPaymentJournal> docs = MapReceiptAndPaymentJournals(xmlString, DocumentTypes.JE, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><receiptAndPaymentJournals success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                // Each journal gets its own transaction, so one failed journal does not undo the
                // journals before it.
                foreach (ReceiptAndPaymentJournal d in docs)
                {
                    success = ProcessReceiptAndPaymentJournal(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    returnString += "<receiptAndPaymentJournal>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</receiptAndPaymentJournal>";
                }
                foreach (ReceiptAndPaymentJournal d in invalidDocs)
                {
                    returnString += "<receiptAndPaymentJournal>" +
                                            "<docNo>" + d.DocumentNumber + "</docNo>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</receiptAndPaymentJournal>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</receiptAndPaymentJournals>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        public string ProcessDepartments(string settingName, string xmlString)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Departments cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException("Departments cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                List<Department> invalidDocs;
                // Departments need no currency format or tax codes, so mapping starts as soon as
                // the XML is cleaned.
                List<Department> docs = MapDepartments(xmlString, out invalidDocs);
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><departments success=" + (char)34 + "successCount" + (char)34 + " total=" + (char)34 + (invalidDocs.Count + docs.Count) + (char)34 + ">";
                bool success = false;
                string errorMessage = string.Empty;
                int successCount = 0;
                foreach (Department d in docs)
                {
                    success = ProcessDepartment(d, out errorMessage);
                    if (success)
                    {
                        successCount += 1;
                    }
                    // Department results are identified by dpt rather than docNo; an invalid
                    // department shows whatever Dpt held when its check failed.
                    returnString += "<department>" +
                                            "<dpt>" + d.Dpt + "</dpt>" +
                                            "<status>" + (success ? "SUCCESS" : "FAILED") + "</status>" +
                                            "<errorMessage>" + errorMessage + "</errorMessage>" +
                                    "</department>";
                }
                foreach (Department d in invalidDocs)
                {
                    returnString += "<department>" +
                                            "<dpt>" + d.Dpt + "</dpt>" +
                                            "<status>" + "Invalid XML" + "</status>" +
                                            "<errorMessage>" + d.ErrorMessage + "</errorMessage>" +
                                    "</department>";
                }
                returnString = returnString.Replace("successCount", successCount.ToString());
                returnString += "</departments>";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        /// <summary>
        /// enquiryName feeds only the error text, while rootName both names the reply root and
        /// selects the mapper.
        /// </summary>
        public string ProcessGeneralLedgerBalance(string settingName, string xmlString)
        {
            return ProcessGeneralLedgerEnquiry(settingName, xmlString, "General Ledger Balance Enquiries", "generalLedgerBalanceEnquiries");
        }

        public string ProcessGeneralLedgerAccount(string settingName, string xmlString)
        {
            return ProcessGeneralLedgerEnquiry(settingName, xmlString, "General Ledger Account Enquiries", "generalLedgerAccountEnquiries");
        }

        public string ProcessSalesTax(string settingName, string xmlString)
        {
            return ProcessGeneralLedgerEnquiry(settingName, xmlString, "Sales Tax Enquiries", "salesTaxEnquiries");
        }

        /// <summary>
        /// The three ledger enquiries share their shape: the mapper builds the report rows as XML
        /// elements, which are returned under one enquiry root with total 1, or with total 0 and no
        /// rows when the mapper found nothing or failed.
        /// </summary>
        private string ProcessGeneralLedgerEnquiry(string settingName, string xmlString, string enquiryName, string rootName)
        {
            NorreLio.Integration.Common.SettingName = settingName;

            string returnString = string.Empty;

            try
            {
                if (!NorreLio.Integration.Common.CheckAPILicensing(out returnString))
                {
                    return returnString;
                }

                connection = NorreLio.Integration.Common.GetSqlConnection();
                if (!NorreLio.Integration.Common.CheckAPICompatibility(connection, out returnString))
                {
                    return returnString;
                }

                if (NorreLio.Integration.Common.Edition == DatabaseEdition.IND)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException(enquiryName + " cannot be processed through the API for Zaltetro Accounting Individual.");
                }
                if (NorreLio.Integration.Common.Edition == DatabaseEdition.BUS)
                {
                    throw new NorreLio.Classes.InvalidUserOperationException(enquiryName + " cannot be processed through the API for Zaltetro Accounting Business.");
                }

                xmlString = NorreLio.Integration.Common.ReplaceUnwantedCharacters(xmlString);
                string enquiryString;
                bool found;
                // Any rootName other than the two ledger names goes to MapSalesTax.
                if (rootName == "generalLedgerBalanceEnquiries")
                {
                    found = MapGeneralLedgerBalance(xmlString, out enquiryString, DocumentTypes.JE);
                }
                else if (rootName == "generalLedgerAccountEnquiries")
                {
                    found = MapGeneralLedgerAccount(xmlString, out enquiryString, DocumentTypes.JE);
                }
                else
                {
                    found = MapSalesTax(xmlString, out enquiryString, DocumentTypes.JE);
                }
                // enquiryString is inserted as raw XML; for example, a sales tax enquiry that
                // finds data returns <salesTaxEnquiries total="1"> followed by the mapper's rows.
                returnString = "<?xml version=" + (char)34 + "1.0" + (char)34 + " encoding=" + (char)34 + "utf-8" + (char)34 + " ?><" + rootName + " total=" + (char)34 + (found ? 1 : 0) + (char)34 + ">" + enquiryString + "</" + rootName + ">";
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return returnString;
        }

        #endregion

        #region General Ledger Private Methods

        /// <summary>
        /// Loads a stored journal entry document by number, or null when there is none.
        /// </summary>
        private JournalEntry LoadDocument(string documentNumber)
        {
            // Hands the lookup the class's current connection and transaction fields by reference.
            return JournalEntries.GetDetails(documentNumber, ref connection, ref transaction);
        }

        /// <summary>
        /// Posts a journal entry to the ledger in one transaction and stores it as a journal entry
        /// document. Each line posts its amount to its account (the AR or AP control account for
        /// customer and vendor lines); a line with a contra account posts the opposite side there,
        /// the tax amount when it has a tax code and the whole amount otherwise, as the mapper
        /// balances it.
        /// </summary>
        private bool ProcessJournalEntry(JournalEntry journalEntry, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // The next document number is generated before the transaction starts; newNo
                // carries its numeric value for the counter update near the end.
                Common.GetLastIDs(connection);
                long newNo = 0;
                string newDocNo = Common.LastIDs.GenerateDocumentNumber(DocumentTypes.JE, out newNo);

                // Kept in the shared field so the catch can roll it back; the same field is passed
                // by reference to clGLEntry below.
                transaction = connection.BeginTransaction();

                clGLEntry glEntry = new clGLEntry(ref transaction, journalEntry.DocumentDate, journalEntry.CurrencyCode, journalEntry.ExchangeRate, true, connection, (int)Common.Edition, Common.Release == Release.Update_2);
                glEntry.CallingModule = clGLEntry.JournalModule.aecjm_GeneralJournal;
                glEntry.EntryType = clGLEntry.JournalEntryType.aecjet_General;
                glEntry.Comment = journalEntry.Comment;
                glEntry.Source = journalEntry.DocumentNumber;
                glEntry.DBVersion = Common.DatabaseVersion;

                foreach (JournalEntryLine line in journalEntry.Lines)
                {
                    // Credit wins whenever it is non-zero, so a line with both sides filled posts
                    // only its credit. Example: Debit 0 and Credit 150 posts a credit of 150;
                    // Debit 100 and Credit 0 posts a debit of 100.
                    bool isCredit = line.Credit != 0;
                    decimal amount = isCredit ? line.Credit : line.Debit;
                    decimal amountF = isCredit ? line.CreditF : line.DebitF;

                    // AR and AP lines post to the linked control account, not to an account of
                    // their own.
                    string account = line.Module == "AR" ? glEntry.LinkedAccounts.AR : line.Module == "AP" ? glEntry.LinkedAccounts.AP : line.Account.GLNumber;
                    AddSignedEntry(glEntry, account, amount, amountF, isCredit, line.LineComment, line.Department);

                    if (line.GLAccountNumber != null && !string.IsNullOrEmpty(line.GLAccountNumber.GLNumber))
                    {
                        // Worked case: a GL line debiting 115, with a tax code, a contra account
                        // and a tax amount of 15, debits 115 to its account and credits 15 to the
                        // contra account with no foreign amount. Without the tax code, the contra
                        // account is credited 115.
                        bool taxOnly = line.Module == "GL" && line.TaxCode.Length > 0;
                        AddSignedEntry(glEntry, line.GLAccountNumber.GLNumber, taxOnly ? line.LineTaxAmount : amount, taxOnly ? 0 : amountF, !isCredit, line.LineComment, line.Department);
                    }
                }

                // The journal number is read only after uCommit, and the document row below
                // records it.
                glEntry.uCommit(journalEntry.UserName, false);
                long journalNumber = glEntry.RETURNTransJournalNumber;

                // The document header and its lines are written in the same transaction as the
                // posting, so a failure in any insert rolls back everything that transaction
                // holds.
                SqlCommand command = new SqlCommand("INSERT INTO tblJournalEntryDoc (strJEDocID, lngJourID, dteSystemDate, dteJournalDate, strUserName, strComment, strCurrency, decExchange) VALUES (@strJEDocID, @lngJourID, @dteSystemDate, @dteJournalDate, @strUserName, @strComment, @strCurrency, @decExchange)", connection, transaction);
                command.Parameters.AddWithValue("@strJEDocID", journalEntry.DocumentNumber);
                command.Parameters.AddWithValue("@lngJourID", journalNumber);
                command.Parameters.AddWithValue("@dteSystemDate", journalEntry.SystemDate);
                command.Parameters.AddWithValue("@dteJournalDate", journalEntry.DocumentDate);
                command.Parameters.AddWithValue("@strUserName", journalEntry.UserName);
                command.Parameters.AddWithValue("@strComment", journalEntry.Comment);
                command.Parameters.AddWithValue("@strCurrency", journalEntry.CurrencyCode);
                command.Parameters.AddWithValue("@decExchange", journalEntry.ExchangeRate);
                command.ExecuteNonQuery();

                foreach (JournalEntryLine line in journalEntry.Lines)
                {
                    // Customer and vendor lines are stored against the control account they posted to.
                    SqlCommand lineCommand = new SqlCommand("INSERT INTO tblJournalEntryDocDT (strJEDocID, intLineNo, dteJournalDate, intGLNumber, strDesc, strLineReference, strComment, decDebits, decCredits, intDept) VALUES (@strJEDocID, @intLineNo, @dteJournalDate, @intGLNumber, @strDesc, @strLineReference, @strComment, @decDebits, @decCredits, @intDept)", connection, transaction);
                    lineCommand.Parameters.AddWithValue("@strJEDocID", journalEntry.DocumentNumber);
                    lineCommand.Parameters.AddWithValue("@intLineNo", line.LineNumber);
                    lineCommand.Parameters.AddWithValue("@dteJournalDate", journalEntry.DocumentDate);
                    lineCommand.Parameters.AddWithValue("@intGLNumber", line.Module == "AR" ? glEntry.LinkedAccounts.AR : line.Module == "AP" ? glEntry.LinkedAccounts.AP : line.Account.GLNumber);
                    // The description comes from the GL account, or from the customer name of the
                    // AR or AP account; any module other than GL and AR is taken as AP.
                    lineCommand.Parameters.AddWithValue("@strDesc", line.Module == "GL" ? line.Account.Description : line.Module == "AR" ? line.ARAccount.CustName : line.APAccount.CustName);
                    lineCommand.Parameters.AddWithValue("@strLineReference", line.Reference);
                    lineCommand.Parameters.AddWithValue("@strComment", line.LineComment);
                    // Debit and credit are stored as given, signs included, even where the ledger
                    // posting above flipped a negative amount.
                    lineCommand.Parameters.AddWithValue("@decDebits", line.Debit);
                    lineCommand.Parameters.AddWithValue("@decCredits", line.Credit);
                    // Stores NULL for the department when none is set.
                    lineCommand.Parameters.AddWithValue("@intDept", line.Department == 0 ? (object)DBNull.Value : line.Department);
                    lineCommand.ExecuteNonQuery();
                }

                // The counter moves on only when the mapper gave this entry the generated number.
                if (newDocNo == journalEntry.DocumentNumber)
                {
                    Common.LastIDs.Save(newNo, ref connection, ref transaction, DocumentTypes.JE);
                }

                transaction.Commit();
                success = true;
                msg = string.Empty;
            }
            catch (Exception e)
            {
                // SqlTransaction.Connection is null once a transaction is committed or rolled
                // back. This test therefore skips the leftover transaction of an earlier document
                // when the failure comes before BeginTransaction.
                if (transaction != null && transaction.Connection != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
                // The message is returned through errorMessage and is also kept on the entry.
                journalEntry.ErrorMessage = e.Message;
            }
            finally
            {
                // Errors from Close are swallowed so they cannot replace the outcome already
                // decided.
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        /// <summary>
        /// Posts a receipt and payment journal against its bank account. A payment line debits its
        /// account with the amount and the tax account with the tax, and credits the bank with the
        /// total; a receipt line does the opposite. In detail mode the bank gets one entry per line
        /// with the line comment, in summary mode one entry per side with the journal comment.
        /// </summary>
        private bool ProcessReceiptAndPaymentJournal(ReceiptAndPaymentJournal journal, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // Unlike journal entries, this generates no document number and writes no document
                // rows; only the ledger posting is made.
                transaction = connection.BeginTransaction();

                clGLEntry glEntry = new clGLEntry(ref transaction, journal.DocumentDate, journal.CurrencyCode, journal.ExchangeRate, true, connection, (int)Common.Edition, Common.Release == Release.Update_2);
                glEntry.CallingModule = clGLEntry.JournalModule.aecjm_GeneralJournal;
                glEntry.EntryType = clGLEntry.JournalEntryType.aecjet_ReceiptPaymentJournal;
                glEntry.Comment = journal.Comment;
                glEntry.Source = journal.DocumentNumber;
                glEntry.DBVersion = Common.DatabaseVersion;

                bool detail = journal.UpdateMethod == JournalUpdateMethod.DETAIL;
                // Payments credit the bank (false = debit the line), receipts debit it.
                foreach (bool isPayment in new bool[] { true, false })
                {
                    // Reset for each side, so payment and receipt bank totals are posted
                    // separately rather than netted.
                    decimal bankTotal = 0, bankTotalF = 0;
                    foreach (ReceiptAndPaymentJournalLine line in isPayment ? journal.PaymentLines : journal.ReceiptLines)
                    {
                        AddSignedEntry(glEntry, line.Account.GLNumber, line.Amount, line.AmountF, !isPayment, line.LineComment, line.Department);
                        if (line.Tax != 0)
                        {
                            if (line.TaxLine == null || line.TaxLine.Count == 0)
                            {
                                // Throwing here rolls back the whole journal, not just the line.
                                throw new InvalidUserOperationException(string.Format("Line {0} has tax but no tax code to post it to.", line.LineNumber));
                            }
                            // Only the linked account of the first tax line receives the tax.
                            AddSignedEntry(glEntry, line.TaxLine[0].LinkedAccount, line.Tax, line.TaxF, !isPayment, line.LineComment, line.Department);
                        }

                        if (detail)
                        {
                            AddSignedEntry(glEntry, journal.Account.GLNumber, line.Total, line.TotalF, isPayment, line.LineComment, line.Department);
                        }
                        else
                        {
                            bankTotal += line.Total;
                            bankTotalF += line.TotalF;
                        }
                    }

                    if (!detail)
                    {
                        // In summary mode a side whose total is zero posts nothing, since
                        // AddSignedEntry skips it. Otherwise, for example, payment totals of 100
                        // and 50 become one bank credit of 150 with no department.
                        AddSignedEntry(glEntry, journal.Account.GLNumber, bankTotal, bankTotalF, isPayment, journal.Comment, 0);
                    }
                }

                glEntry.uCommit(journal.UserName, false);

                transaction.Commit();
                success = true;
                msg = string.Empty;
            }
            catch (Exception e)
            {
                if (transaction != null && transaction.Connection != null) { transaction.Rollback(); }
                success = false;
                msg = e.Message;
                journal.ErrorMessage = e.Message;
            }
            finally
            {
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        /// <summary>
        /// Adds a ledger entry whose amount may be negative: a negative amount is posted as a
        /// positive one on the other side. A zero amount posts nothing.
        /// </summary>
        private static void AddSignedEntry(clGLEntry glEntry, string account, decimal amount, decimal amountF, bool isCredit, string comment, int department)
        {
            // Worked case: an amount of -40 with a foreign amount of -20 on the debit side posts a
            // credit of 40 with a foreign amount of 20.
            if (amount < 0)
            {
                amount *= -1;
                amountF *= -1;
                isCredit = !isCredit;
            }
            // Checked after the flip, so an entry with a zero amount but a non-zero foreign amount
            // still posts.
            if (amount == 0 && amountF == 0)
            {
                return;
            }
            // A foreign amount that is still negative after the flip is posted as 0; an amount of
            // -40 with a foreign amount of 5 gives 40 and 0.
            glEntry.AddEntry(account, amount, isCredit, comment, department, amountF < 0 ? 0 : amountF);
        }

        /// <summary>
        /// Each department element gives a department number (dpt, 1000 to 9999, as the ledger
        /// accepts them) and a description. Departments that fail a check go to invalidDepartments
        /// with the reason.
        /// </summary>
        private List<Department> MapDepartments(string xmlString, out List<Department> invalidDepartments)
        {
            List<Department> departments = new List<Department>();
            invalidDepartments = new List<Department>();

            XmlDocument xmlDoc = new XmlDocument();
            // LoadXml throws on malformed XML, which fails the whole call instead of marking
            // single departments invalid.
            xmlDoc.LoadXml(xmlString);

            // Matches department elements at any depth, with exact case; their child names are
            // compared lower-cased, so DPT or Description are accepted too.
            foreach (XmlNode node in xmlDoc.GetElementsByTagName("department"))
            {
                Department department = new Department();
                try
                {
                    foreach (XmlNode child in node.ChildNodes)
                    {
                        // Unknown child elements are skipped, and when a child repeats, the last
                        // value read wins.
                        switch (child.Name.ToLower())
                        {
                            case "dpt":
                                int number;
                                if (!int.TryParse(child.InnerText, out number) || number < 1000 || number > 9999)
                                {
                                    throw new InvalidUserOperationException("The department number must be between 1000 and 9999.");
                                }
                                department.Dpt = number;
                                break;
                            case "description":
                                if (child.InnerText.Length == 0)
                                {
                                    throw new InvalidUserOperationException("Description is required.");
                                }
                                if (child.InnerText.Length > 50)
                                {
                                    throw new InvalidUserOperationException("The max length for department is 50.");
                                }
                                department.Description = child.InnerText;
                                break;
                        }
                    }

                    // These checks catch a department whose dpt or description element is missing,
                    // since the checks above run only on elements that are present.
                    if (department.Dpt == 0)
                    {
                        throw new InvalidUserOperationException("Department number is required.");
                    }
                    if (department.Description.Length == 0)
                    {
                        throw new InvalidUserOperationException("Description is required.");
                    }

                    departments.Add(department);
                }
                catch (Exception e)
                {
                    department.ErrorMessage = e.Message;
                    invalidDepartments.Add(department);
                }
            }

            return departments;
        }

        /// <summary>
        /// Adds the department, or updates the description of an existing one.
        /// </summary>
        private bool ProcessDepartment(Department department, out string errorMessage)
        {
            bool success = false;
            string msg = string.Empty;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // The department is written without a transaction: Exists gets null, and the
                // commands below run on the connection alone, each committing on its own.
                transaction = null;
                department.Exists = Departments.Exists(department, ref connection, ref transaction);

                // Another department with this description would make description lookups
                // ambiguous.
                SqlCommand check = new SqlCommand("SELECT COUNT(intDept) FROM tblDepartments WHERE strDesc = @SQstrDesc AND intDept <> @SQintDept", connection);
                check.Parameters.AddWithValue("@SQstrDesc", department.Description);
                check.Parameters.AddWithValue("@SQintDept", department.Dpt);
                // Excluding the department's own number lets an update keep its description:
                // saving department 1000 with its current description counts 0 rows.
                if (Convert.ToInt32(check.ExecuteScalar()) > 0)
                {
                    throw new InvalidUserOperationException("Another department already has the description " + department.Description + ".");
                }

                // Exists, read above, picks UPDATE or INSERT; the duplicate check and the write
                // are separate statements.
                SqlCommand command = new SqlCommand(department.Exists
                    ? "UPDATE tblDepartments SET strDesc = @SQstrDesc WHERE intDept = @SQintDept"
                    : "INSERT INTO tblDepartments (intDept, strDesc) VALUES (@SQintDept, @SQstrDesc)", connection);
                command.Parameters.AddWithValue("@SQintDept", department.Dpt);
                command.Parameters.AddWithValue("@SQstrDesc", department.Description);
                command.ExecuteNonQuery();

                success = true;
            }
            catch (Exception e)
            {
                // No rollback is needed, since nothing here ran in a transaction.
                success = false;
                msg = e.Message;
                department.ErrorMessage = e.Message;
            }
            finally
            {
                try
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }

            errorMessage = msg;
            return success;
        }

        #endregion
    }

    /// <summary>
    /// The tax side of a journal line. The ledger's tax definitions tag their purchase accounts with
    /// the AP journal module and their sales accounts with the AR module
    /// (JournalEntries.GetTaxForGL), and a line's tax type is compared with that tag.
    /// </summary>
    internal class ReturnLineTaxType
    {
        /// <summary>
        /// Each member equals the int value of its module, so a line's tax type and a module value
        /// can be compared as integers.
        /// </summary>
        internal enum LineTaxType
        {
            TaxHoldingAccGstInput = (int)mEnums.PL_JournalEntryModules.AP,
            TaxHoldingAccGstOutput = (int)mEnums.PL_JournalEntryModules.AR
        }
    }
}

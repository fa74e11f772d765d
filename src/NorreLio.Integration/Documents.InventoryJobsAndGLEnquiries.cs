using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Linq;
using System.Data.SqlClient;
using System.IO;
using NorreLio.Classes;
using System.Windows.Forms;
using System.Data;

using System.Web.Services;

using Microsoft.VisualBasic;
using System.Xml.XPath;
using System.Xml.Serialization;
using System.Data.Common;

namespace NorreLio.Integration
{
    public partial class Documents : BaseClass
    {
        #region Main Methods

        #region Process Inventory Adjustment

        public string ProcessInventoryAdjustments(string settingName, string xmlString)
        {

            Common.SettingName = settingName;
            string xmlOut = string.Empty;
            try
            {

                if (!Common.CheckAPILicensing(out xmlOut)) return xmlOut;
                this.connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(this.connection, out xmlOut)) return xmlOut;
                if (Common.Edition == DatabaseEdition.IND) throw new InvalidUserOperationException("Inventory Adjustments cannot be processed through the API for Zaltetro Accounting Individual.");
                if (Common.Edition == DatabaseEdition.BUS) throw new InvalidUserOperationException("Inventory Adjustments cannot be processed through the API for Zaltetro Accounting Business.");

                // Replace unwanted characters (eg. " & ", "&" to " &amp; ")
                xmlString = Common.ReplaceUnwantedCharacters(xmlString);

                // Get Organisation currency formating
                if (Common.Edition == DatabaseEdition.ENT || Common.Edition == DatabaseEdition.PRE)
                    _currencyFormat = new NorreLio.Classes.clCurrencyFormat(this.connection);

                List<NorreLio.Integration.Inv.Adjustment> invalidAdjustments;
                List<NorreLio.Integration.Inv.Adjustment> adjustments = MapInventoryAdjustments(xmlString, out invalidAdjustments);

                // Process Adjustment
                xmlOut = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><inventoryAdjustments success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invalidAdjustments.Count + adjustments.Count);
                bool Result = false;
                string ErrorMessage = string.Empty;
                int countSuccess = 0;
                foreach (NorreLio.Integration.Inv.Adjustment Adj in adjustments)
                {
                    Result = this.ProcessInventoryAdjustment(Adj, out ErrorMessage);
                    if (Result) countSuccess++;
                    xmlOut += string.Format("<inventoryAdjustment><docNo>{0}</docNo><status>{1}</status><errorMessage>{2}</errorMessage></inventoryAdjustment>", Adj.DocNumber, Result ? "SUCCESS" : "FAILED", ErrorMessage);
                }
                foreach (NorreLio.Integration.Inv.Adjustment Adj in invalidAdjustments)
                {
                    xmlOut += string.Format("<inventoryAdjustment><docNo>{0}</docNo><status>{1}</status><errorMessage>{2}</errorMessage></inventoryAdjustment>", Adj.DocNumber, "Invalid XML", Adj.ErrorMessage);
                }
                xmlOut = xmlOut.Replace("successCount", countSuccess.ToString());
                xmlOut += "</inventoryAdjustments>";

                return xmlOut;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion

        #region Process Stock Pick

        public string ProcessStockPick(string settingName, string xmlString)
        {
            Common.SettingName = settingName;
            string xmlOut = string.Empty;

            try
            {
                if (!Common.CheckAPILicensing(out xmlOut)) return xmlOut;
                this.connection = Common.GetSqlConnection();
                if (!Common.CheckAPICompatibility(this.connection, out xmlOut)) return xmlOut;
                if (Common.Edition == DatabaseEdition.IND) throw new InvalidUserOperationException("Stock Pick Tickets cannot be processed through the API for Zaltetro Accounting Individual.");
                if (Common.Edition == DatabaseEdition.BUS) throw new InvalidUserOperationException("Stock Pick Tickets cannot be processed through the API for Zaltetro Accounting Business.");

                // Replace unwanted characters (eg. " & ", "&" to " &amp; ")
                xmlString = Common.ReplaceUnwantedCharacters(xmlString);

                // Get Organisation currency formating
                _currencyFormat = new NorreLio.Classes.clCurrencyFormat(this.connection);

                List<NorreLio.Integration.WH.Document> invalidStockPicks;
                List<NorreLio.Integration.WH.Document> stockPicks = this.MapWarehouseDocuments(xmlString, DocumentTypes.SP, out invalidStockPicks);

                // Process Stock Pick
                xmlOut = string.Format("<?xml version={0}1.0{0} encoding={0}utf-8{0} ?><documents success={0}successCount{0} total={0}{1}{0}>", Convert.ToChar(34), invalidStockPicks.Count + stockPicks.Count);
                bool Result = false;
                string ErrorMessage = string.Empty;
                int countSuccess = 0;
                foreach (NorreLio.Integration.WH.Document stockPick in stockPicks)
                {
                    Result = this.ProcessWHStockPick(stockPick, out ErrorMessage);
                    if (Result) countSuccess++;
                    xmlOut += string.Format("<document><docNo>{0}</docNo><status>{1}</status><errorMessage>{2}</errorMessage></document>", stockPick.DocumentNumber, Result ? "SUCCESS" : "FAILED", ErrorMessage);
                }

                foreach (NorreLio.Integration.WH.Document invalidStockPick in invalidStockPicks)
                {
                    xmlOut += string.Format("<document><docNo>{0}</docNo><status>{1}</status><errorMessage>{2}</errorMessage></document>", invalidStockPick.DocumentNumber, "Invalid XML", invalidStockPick.ErrorMessage);
                }
                xmlOut = xmlOut.Replace("successCount", countSuccess.ToString());
                xmlOut += "</documents>";

                return xmlOut;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        #endregion

        #endregion

        #region Accounting Map Methods

        private bool MapGeneralLedgerBalance(string xmlString, out string xmlStringout, DocumentTypes documentType)
        {
            bool bResult = false;

            string sResult = string.Empty;
            string Filepath = string.Empty;

            DataSet ds = new DataSet();

            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xmlString);
                NorreLio.Integration.GL.GeneralLedgerBalance oGLB = null;
                XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("generalLedger");


                foreach (XmlNode xmlNode in xmlNodes)
                {
                    oGLB = new NorreLio.Integration.GL.GeneralLedgerBalance();

                    oGLB.DocumentType = documentType;
                    oGLB.UserName = Common.Username;
                    int intNode = -1;
                    for (int i = 0; i < xmlNode.ChildNodes.Count; i++)
                    {
                        XmlNode xmlNode1 = xmlNode.ChildNodes[i];
                        switch (xmlNode1.Name.ToLower())
                        {
                            case "options":
                                if (xmlNode1.InnerText.Length == 0)
                                {

                                    throw new NorreLio.Classes.InvalidUserOperationException("Options required.");
                                }
                                oGLB.Options = xmlNode1.InnerText;
                                break;
                            case "sortedby":
                                if (xmlNode1.InnerText.Length == 0)
                                {
                                    throw new NorreLio.Classes.InvalidUserOperationException("SortedBy required.");
                                }
                                oGLB.SortedBy = xmlNode1.InnerText;
                                break;
                            case "asat":
                                if (xmlNode1.InnerText.Length == 0)
                                {
                                    throw new NorreLio.Classes.InvalidUserOperationException("AsAt is required.");
                                }

                                DateTime asAtDate = Common.DefaultDate;
                                DateTime.TryParse(xmlNode1.InnerText, out asAtDate);
                                oGLB.AsAt = Convert.ToDateTime(asAtDate.ToShortDateString());
                                break;
                            case "accountlines":
                                intNode = i;
                                break;
                        }
                    }

                    NorreLio.Integration.GL.Account oGLAcc = null;
                    decimal runningBalance = default(decimal);
                    for (int j = 0; j < xmlNode.ChildNodes[intNode].ChildNodes.Count; j++)
                    {

                        XmlNode xndata1 = xmlNode.ChildNodes[intNode].ChildNodes[j];
                        NorreLio.Integration.GL.GeneralLedgerBalanceReportLines oGLBRL = new NorreLio.Integration.GL.GeneralLedgerBalanceReportLines();

                        for (int k = 0; k < xndata1.ChildNodes.Count; k++)
                        {
                            XmlNode xndata2 = xndata1.ChildNodes[k];
                            switch (xndata2.Name.ToLower())
                            {
                                case "lineno":
                                    if (xndata2.InnerText.Length == 0)
                                        throw new NorreLio.Classes.InvalidUserOperationException("Line Number is required.");
                                    oGLBRL.LineNumber = xndata2.InnerText.Length > 0 ? Convert.ToInt32(xndata2.InnerText) : 0;
                                    break;
                                case "accountnumber":

                                    if (xndata2.InnerText.Length > 0)
                                    {
                                        oGLAcc = NorreLio.Integration.GL.Accounts.GetDetails(xndata2.InnerText, ref connection, ref transaction);

                                        if (!oGLAcc.Exists)
                                            throw new NorreLio.Classes.InvalidUserOperationException("The specified account number does not exist.");

                                        if (oGLAcc.InActive)
                                            throw new NorreLio.Classes.InvalidUserOperationException("The specified account number is not active.");

                                        oGLBRL.Account = oGLAcc;
                                        oGLBRL.AccountNew = xndata2.InnerText;
                                    }
                                    else
                                        throw new NorreLio.Classes.InvalidUserOperationException(string.Format("Account Number for line {0} is required.", oGLBRL.LineNumber));

                                    break;
                                case "accountname":
                                    if (xndata2.InnerText.Length == 0)
                                        throw new NorreLio.Classes.InvalidUserOperationException("Account Name required.");
                                    oGLBRL.AccountName = xndata2.InnerText;
                                    break;

                            }
                        }

                        SqlCommand myCommand2 = new SqlCommand();
                        string SQAcct = oGLBRL.AccountNew;
                        decimal decOpenBal = 0;
                        int intType = 0;

                        myCommand2.Parameters.AddWithValue("@SQAcct", SQAcct);
                        if (oGLB.Options == "Current Year")
                        {
                            myCommand2.CommandText = "SELECT decOpenBalance, intAccType FROM tblAccounts WHERE intGLNumber = @SQAcct";
                        }
                        if (oGLB.Options == "Previous Year")
                        {
                            myCommand2.CommandText = "SELECT decOpenBalance, intAccType FROM tblAccountsLY WHERE intGLNumber = @SQAcct";
                        }
                        if (oGLB.Options == "History Year")
                        {
                            myCommand2.CommandText = "SELECT decOpenBalance, intAccType FROM tblAccountsHist WHERE intGLNumber = @SQAcct";
                        }
                        myCommand2.Connection = this.connection;
                        if (this.connection.State == ConnectionState.Closed)
                        {
                            this.connection.Open();
                        }
                        SqlDataReader dr2 = myCommand2.ExecuteReader();
                        while (dr2.Read())
                        {
                            decOpenBal = Convert.ToDecimal(dr2[0].ToString());
                            intType = Convert.ToInt32(dr2[1].ToString());
                        };
                        if (this.connection.State == ConnectionState.Open)
                        {
                            this.connection.Close();
                        }
                        dr2.Close();
                        SqlCommand myCommand3 = new SqlCommand();

                        string sTxt = string.Empty;
                        if (oGLB.Options == "Current Year")
                        {
                            sTxt = "SELECT ISNULL(SUM(tblJournalEnt.decAmount),0) FROM tblJournalEnt INNER JOIN tblJournal ON tblJournalEnt.lngJourID = tblJournal.lngJourID WHERE (tblJournal.dteJournalDate < @SQStart) AND (tblJournalEnt.intGLNumber = @SQAcct)";
                        }

                        if (oGLB.Options == "Previous Year")
                        {
                            sTxt = "SELECT ISNULL(SUM(tblJournalEntLY.decAmount),0) FROM tblJournalEntLY INNER JOIN tblJournalLY ON tblJournalEntLY.lngJourID = tblJournalLY.lngJourID WHERE (tblJournalLY.dteJournalDate < @SQStart) AND (tblJournalEntLY.intGLNumber = @SQAcct)";
                        }
                        if (oGLB.Options == "History Year")
                        {
                            sTxt = "SELECT ISNULL(SUM(tblJournalEntHist.decAmount),0) FROM tblJournalEntHist INNER JOIN tblJournalHist ON tblJournalEntHist.lngJourID = tblJournalHist.lngJourID  WHERE (tblJournalHist.dteJournalDate < @SQStart) AND (tblJournalEntHist.intGLNumber = @SQAcct)";
                        }
                        myCommand3.CommandText = sTxt;
                        myCommand3.Connection = connection;
                        if (this.connection.State == ConnectionState.Closed)
                        {
                            connection.Open();
                        }
                        myCommand3.Parameters.AddWithValue("@SQStart", oGLB.AsAt);
                        myCommand3.Parameters.AddWithValue("@SQAcct", SQAcct);
                        decimal decBF = Convert.ToDecimal(myCommand3.ExecuteScalar());
                        decimal decNetOpenBal = decOpenBal + decBF;

                        DataTable dtGL = new DataTable();
                        DataColumn dc1 = new DataColumn("Group", System.Type.GetType("System.Int32"));
                        DataColumn dc2 = new DataColumn("AcctType", System.Type.GetType("System.String"));
                        DataColumn dc3 = new DataColumn("Account", System.Type.GetType("System.String"));
                        DataColumn dc4 = new DataColumn("Description", System.Type.GetType("System.String"));
                        DataColumn dc5 = new DataColumn("Date", System.Type.GetType("System.String"));
                        DataColumn dc6 = new DataColumn("Comment", System.Type.GetType("System.String"));
                        DataColumn dc7 = new DataColumn("Source", System.Type.GetType("System.String"));
                        DataColumn dc8 = new DataColumn("Journal", System.Type.GetType("System.String"));
                        DataColumn dc9 = new DataColumn("Debits", System.Type.GetType("System.String"));
                        DataColumn dc10 = new DataColumn("Credits", System.Type.GetType("System.String"));
                        DataColumn dc11 = new DataColumn("Amount", System.Type.GetType("System.String"));
                        dtGL.Columns.Add(dc1);
                        dtGL.Columns.Add(dc2);
                        dtGL.Columns.Add(dc3);
                        dtGL.Columns.Add(dc4);
                        dtGL.Columns.Add(dc5);
                        dtGL.Columns.Add(dc6);
                        dtGL.Columns.Add(dc7);
                        dtGL.Columns.Add(dc8);
                        dtGL.Columns.Add(dc9);
                        dtGL.Columns.Add(dc10);
                        dtGL.Columns.Add(dc11);

                        DataRow dr = dtGL.NewRow();
                        dr[0] = 0;
                        dr[1] = intType;
                        dr[2] = SQAcct;
                        dr[3] = oGLBRL.AccountName;
                        dr[4] = oGLB.AsAt;
                        dr[5] = "Balance Forward";
                        dr[6] = " ";
                        dr[7] = 0;
                        dr[8] = 0;
                        dr[9] = 0;
                        dr[10] = decNetOpenBal;
                        dtGL.Rows.Add(dr);
                        SqlCommand myCommand = new SqlCommand();

                        string strA = "SELECT tblJournal.dteJournalDate, CASE WHEN tblJournal.intModule = @SQModule THEN CASE WHEN tblJournalEnt.strComment = '' THEN tblJournal.strComment ELSE tblJournalEnt.strComment END ELSE tblJournal.strComment END AS Comment, tblJournal.strSource, tblJournal.lngJourID, tblJournalEnt.decDebits AS Debits, tblJournalEnt.decCredits AS Credits, tblJournalEnt.decAmount AS Amount, tblJournalEnt.decAllocatedAmtToDate, tblJournalEnt.decUnAllocatedAmt, CASE WHEN ISNULL(tblBankRecTrans.strSource, '') = '' THEN ISNULL((SELECT JDT.strLineReference FROM tblJournalEntryDoc JHR INNER JOIN tblJournalEntryDocDT JDT ON JHR.strJEDocID = JDT.strJEDocID WHERE JHR.lngJourID = tblJournal.lngJourID AND JHR.strJEDocID = tblJournal.strSource AND JDT.intGLNumber = tblJournalEnt.intGLNumber AND JDT.intLineNo = tblJournalEnt.intLineNum),'') ELSE ISNULL(tblBankRecTrans.strSource, '') END FROM tblJournal INNER JOIN tblJournalEnt ON tblJournal.lngJourID = tblJournalEnt.lngJourID LEFT OUTER JOIN tblBankRecTrans ON tblBankRecTrans.lngJourID = tblJournalEnt.lngJourID AND tblBankRecTrans.intLineNum = tblJournalEnt.intLineNum AND tblBankRecTrans.dteJourDate = tblJournal.dteJournalDate WHERE (tblJournal.dteJournalDate = @SQStart) AND (tblJournalEnt.intGLNumber = @SQAcct)";
                        string strB = "SELECT tblJournalLY.dteJournalDate, CASE WHEN tblJournalLY.intModule = @SQModule THEN CASE WHEN tblJournalEntLY.strComment = '' THEN tblJournalLY.strComment ELSE tblJournalEntLY.strComment END ELSE tblJournalLY.strComment END AS Comment, tblJournalLY.strSource, tblJournalLY.lngJourID, tblJournalEntLY.decDebits AS Debits, tblJournalEntLY.decCredits AS Credits, tblJournalEntLY.decAmount AS Amount, tblJournalEntLY.decAllocatedAmtToDate, tblJournalEntLY.decUnAllocatedAmt, CASE WHEN ISNULL(tblBankRecTrans.strSource, '') = '' THEN ISNULL((SELECT JDT.strLineReference FROM tblJournalEntryDoc JHR INNER JOIN tblJournalEntryDocDT JDT ON JHR.strJEDocID = JDT.strJEDocID WHERE JHR.lngJourID = tblJournalLY.lngJourID AND JHR.strJEDocID = tblJournalLY.strSource AND JDT.intGLNumber = tblJournalEntLY.intGLNumber AND JDT.intLineNo = tblJournalEntLY.intLineNum),'') ELSE ISNULL(tblBankRecTrans.strSource, '') END FROM tblJournalLY INNER JOIN tblJournalEntLY ON tblJournalLY.lngJourID = tblJournalEntLY.lngJourID LEFT OUTER JOIN tblBankRecTrans ON tblBankRecTrans.lngJourID = tblJournalEntLY.lngJourID AND tblBankRecTrans.intLineNum = tblJournalEntLY.intLineNum AND tblBankRecTrans.dteJourDate = tblJournalLY.dteJournalDate WHERE  (tblJournalEntLY.intGLNumber = @SQAcct)";
                        string strC = "SELECT tblJournalHist.dteJournalDate, CASE WHEN tblJournalHist.intModule = @SQModule THEN CASE WHEN tblJournalEntHist.strComment = '' THEN tblJournalHist.strComment ELSE tblJournalEntHist.strComment END ELSE tblJournalHist.strComment END AS Comment, tblJournalHist.strSource, tblJournalHist.lngJourID, tblJournalEntHist.decDebits AS Debits, tblJournalEntHist.decCredits AS Credits, tblJournalEntHist.decAmount AS Amount, tblJournalEntHist.decAllocatedAmtToDate, tblJournalEntHist.decUnAllocatedAmt, CASE WHEN ISNULL(tblBankRecTrans.strSource, '') = '' THEN ISNULL((SELECT JDT.strLineReference FROM tblJournalEntryDoc JHR INNER JOIN tblJournalEntryDocDT JDT ON JHR.strJEDocID = JDT.strJEDocID WHERE JHR.lngJourID = tblJournalHist.lngJourID AND JHR.strJEDocID = tblJournalHist.strSource AND JDT.intGLNumber = tblJournalEntHist.intGLNumber AND JDT.intLineNo = tblJournalEntHist.intLineNum),'') ELSE ISNULL(tblBankRecTrans.strSource, '') END FROM tblJournalHist INNER JOIN tblJournalEntHist ON tblJournalHist.lngJourID = tblJournalEntHist.lngJourID AND tblJournalHist.uidYearID = tblJournalEntHist.uidYearID LEFT OUTER JOIN tblBankRecTrans ON tblBankRecTrans.lngJourID = tblJournalEntHist.lngJourID AND tblBankRecTrans.intLineNum = tblJournalEntHist.intLineNum AND tblBankRecTrans.dteJourDate = tblJournalHist.dteJournalDate WHERE (tblJournalHist.dteJournalDate = @SQStart) AND (tblJournalEntHist.intGLNumber = @SQAcct)";


                        if (oGLB.UnallocTransactions == 0)
                        {
                            strA += " AND tblJournalEnt.decUnAllocatedAmt <> 0";
                            strB += " AND tblJournalEntLY.decUnAllocatedAmt <> 0";
                            strC += " AND tblJournalEntHist.decUnAllocatedAmt <> 0";
                        }
                        if (oGLB.OptJournalRange)
                        {
                            strA += " AND tblJournal.lngJourID BETWEEN @SQJourStart AND @SQJourEnd";
                            strB += " AND tblJournalLY.lngJourID BETWEEN @SQJourStart AND @SQJourEnd";
                            strC += " AND tblJournalHist.lngJourID BETWEEN @SQJourStart AND @SQJourEnd";
                            myCommand.Parameters.AddWithValue("@SQJourStart", oGLB.NudJourStart);
                            myCommand.Parameters.AddWithValue("@SQJourEnd", oGLB.NudJourEnd);
                        }
                        if (oGLB.SortedBy == "Date")
                        {
                            strA += " ORDER BY tblJournal.dteJournalDate, tblJournal.lngJourID";
                            strB += " ORDER BY tblJournalLY.dteJournalDate, tblJournalLY.lngJourID";
                            strC += " ORDER BY tblJournalHist.dteJournalDate, tblJournalHist.lngJourID";
                        }
                        else
                        {
                            strA += " ORDER BY tblJournal.lngJourID, tblJournal.dteJournalDate";
                            strB += " ORDER BY tblJournalLY.lngJourID, tblJournalLY.dteJournalDate";
                            strC += " ORDER BY tblJournalHist.lngJourID, tblJournalHist.dteJournalDate";
                        }
                        if (oGLB.Options == "Current Year")
                        {
                            myCommand.CommandText = strA;
                        }
                        if (oGLB.Options == "Previous Year")
                        {
                            myCommand.CommandText = strB;
                        }
                        if (oGLB.Options == "History Year")
                        {
                            myCommand.CommandText = strC;
                        }
                        myCommand.Parameters.AddWithValue("@SQStart", oGLB.AsAt);
                        myCommand.Parameters.AddWithValue("@SQAcct", SQAcct);
                        myCommand.Parameters.AddWithValue("@SQModule", NorreLio.Classes.clGLEntry.JournalModule.Main);
                        myCommand.Connection = this.connection;
                        if (this.connection.State == ConnectionState.Closed)
                        {
                            connection.Open();
                        }

                        SqlDataReader dr1 = myCommand.ExecuteReader();
                        int intCount = 0;
                        while (dr1.Read())
                        {
                            DataRow drGL = dtGL.NewRow();
                            drGL[0] = 0;
                            drGL[1] = intType;
                            drGL[2] = SQAcct;
                            drGL[3] = oGLBRL.AccountName;
                            drGL[4] = oGLB.AsAt;
                            drGL[5] = dr1["Comment"];
                            drGL[6] = dr1["strsource"];
                            drGL[7] = dr1[3];
                            drGL[8] = dr1["Debits"];
                            drGL[9] = dr1["Credits"];
                            if (intCount == 0)
                            {
                                runningBalance = decNetOpenBal + Convert.ToDecimal(dr1["Amount"]);
                            }
                            else
                            {
                                runningBalance = runningBalance + Convert.ToDecimal(dr1["Debits"]) - Convert.ToDecimal(dr1["Credits"]);
                            }
                            drGL[10] = runningBalance;
                            dtGL.Rows.Add(drGL);
                            intCount += 1;
                        }
                        dr1.Close();
                        ds.Tables.Add(dtGL);
                    }
                    if (ds.Tables[0].Rows.Count <= 0)
                    {
                        throw new NorreLio.Classes.InvalidUserOperationException("The report requested was blank and therefore cancelled.");


                    }
                    else
                    {

                        Filepath = string.Format(@"{0}\Obberen\XML\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));

                        if (!System.IO.Directory.Exists(Filepath))
                            System.IO.Directory.CreateDirectory(Filepath);

                        Filepath = string.Format(@"{0}\Obberen\XML\ENQUIRIES_CUST_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
                        XmlTextWriter m_xmlw = new XmlTextWriter(Filepath, System.Text.Encoding.UTF8);
                        m_xmlw.Formatting = Formatting.Indented;
                        m_xmlw.Indentation = 1;
                        m_xmlw.IndentChar = '\t';

                        for (int intTablecount = 0; intTablecount < ds.Tables.Count; intTablecount++)
                        {

                            for (int intRowCount = 0; intRowCount < ds.Tables[intTablecount].Rows.Count; intRowCount++)
                            {
                                m_xmlw.WriteStartElement("Date");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Date"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Comment");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Comment"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Source");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Source"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Journal");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Journal"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Debits");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Debits"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Credits");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Credits"].ToString());
                                m_xmlw.WriteEndElement();
                                m_xmlw.WriteStartElement("Amount");
                                m_xmlw.WriteValue(ds.Tables[intTablecount].Rows[intRowCount]["Amount"].ToString());
                                m_xmlw.WriteEndElement();
                            }
                        }
                        m_xmlw.Close();
                        bResult = true;
                        sResult = System.IO.File.ReadAllText(Filepath);
                    }
                }



            }
            catch
            {
                bResult = false;
                sResult = string.Empty;
            }
            finally
            {
                if (System.IO.File.Exists(Filepath))
                {
                    System.IO.File.Delete(Filepath);
                }
            }
            xmlStringout = sResult;
            return bResult;
        }

        private bool MapGeneralLedgerAccount(string xmlString, out string xmlStringout, DocumentTypes documentType)
        {
            // Variable declaration and initialistion
            bool bResult = false;

            string sResult = string.Empty;
            string Filepath = string.Empty;

            DataSet ds = new DataSet();

            try
            {
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(xmlString);

                XmlNodeList xmlNodes = xmlDoc.GetElementsByTagName("generalAccountmaster");
                NorreLio.Integration.GL.GeneralLedgerAccount oGLA = new NorreLio.Integration.GL.GeneralLedgerAccount();

                foreach (XmlNode xmlNode in xmlNodes)
                {
                    oGLA.DocumentType = documentType;
                    oGLA.UserName = Common.Username;
                    for (int i = 0; i < xmlNode.ChildNodes.Count; i++)
                    {
                        XmlNode xmlNode1 = xmlNode.ChildNodes[i];
                        switch (xmlNode1.Name.ToLower())
                        {
                            case "accountnumber":

                                if (xmlNode1.InnerText.Length > 0)
                                {
                                    NorreLio.Integration.GL.Account accou = NorreLio.Integration.GL.Accounts.GetDetails(xmlNode1.InnerText, ref connection, ref transaction);

                                    if (!accou.Exists)
                                        throw new NorreLio.Classes.InvalidUserOperationException("The specified account number does not exist.");

                                    if (accou.InActive)
                                        throw new NorreLio.Classes.InvalidUserOperationException("The specified account number is not active.");


                                    oGLA.Account = accou;
                                    oGLA.AccountNew = xmlNode1.InnerText;
                                }
                                else
                                    throw new NorreLio.Classes.InvalidUserOperationException("Account Number  is required.");

                                break;
                            case "description":
                                if (xmlNode1.InnerText.Length == 0)
                                    throw new NorreLio.Classes.InvalidUserOperationException("Account Name required.");
                                oGLA.AccountName = xmlNode1.InnerText;
                                break;

                        }
                    }
                    string SQAcct = oGLA.AccountNew;

                    SqlCommand myCommand1 = new SqlCommand();
                    myCommand1.CommandText = "select * from tblaccounts where bitbank = 1 and bitRecon = 1 and intGLNumber = @intGLNumber";
                    myCommand1.Connection = this.connection;
                    if (this.connection.State == ConnectionState.Closed)
                    {
                        this.connection.Open();
                    }

                    myCommand1.Parameters.AddWithValue("@intGLNumber", SQAcct);
                    SqlDataReader dataReader = myCommand1.ExecuteReader();

                    DataTable dtga = new DataTable();
                    DataColumn dc1 = new DataColumn("AccountNo", System.Type.GetType("System.String"));
                    DataColumn dc2 = new DataColumn("AccountName", System.Type.GetType("System.String"));
                    DataColumn dc3 = new DataColumn("OpenBalance", System.Type.GetType("System.String"));
                    DataColumn dc4 = new DataColumn("Balance", System.Type.GetType("System.String"));                    
                    dtga.Columns.Add(dc1);
                    dtga.Columns.Add(dc2);
                    dtga.Columns.Add(dc3);
                    dtga.Columns.Add(dc4);
                    DataRow dra = dtga.NewRow();

                    while (dataReader.Read())
                    {
                        dra[0] = dataReader["intGLNumber"];
                        dra[1] = dataReader["strDesc"];
                        dra[2] = dataReader["decOpenBalance"];
                        dra[3] = dataReader["decBalance"];                        
                        dtga.Rows.Add(dra);                        
                    }

                    ds.Tables.Add(dtga);
                    if (ds.Tables[0].Rows.Count <= 0)
                    {
                        throw new NorreLio.Classes.InvalidUserOperationException("The report requested was blank and therefore cancelled.");
                    }
                    else
                    {
                        Filepath = string.Format(@"{0}\Obberen\XML\", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData));
                        if (!System.IO.Directory.Exists(Filepath))
                            System.IO.Directory.CreateDirectory(Filepath);

                        Filepath = string.Format(@"{0}\Obberen\XML\ENQUIRIES_CUST_{1}_{2}.xml", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), DateTime.Now.ToString("yyyy-MM-dd HHmmss"), Guid.NewGuid().ToString("N"));
                        XmlTextWriter m_xmlw = new XmlTextWriter(Filepath, System.Text.Encoding.UTF8);
                        m_xmlw.Formatting = Formatting.Indented;
                        m_xmlw.Indentation = 1;
                        m_xmlw.IndentChar = '\t';
                        for (int intRowCount = 0; intRowCount < ds.Tables[0].Rows.Count; intRowCount++)
                        {
                            m_xmlw.WriteStartElement("AccountNo");
                            m_xmlw.WriteValue(ds.Tables[0].Rows[intRowCount]["AccountNo"].ToString());
                            m_xmlw.WriteEndElement();
                            m_xmlw.WriteStartElement("AccountName");
                            m_xmlw.WriteValue(ds.Tables[0].Rows[intRowCount]["AccountName"].ToString());
                            m_xmlw.WriteEndElement();
                            m_xmlw.WriteStartElement("OpenBalance");
                            m_xmlw.WriteValue(ds.Tables[0].Rows[intRowCount]["OpenBalance"].ToString());
                            m_xmlw.WriteEndElement();
                            m_xmlw.WriteStartElement("Balance");
                            m_xmlw.WriteValue(ds.Tables[0].Rows[intRowCount]["Balance"].ToString());
                            m_xmlw.WriteEndElement();                           
                        }
                        m_xmlw.Close();
                        bResult = true;
                        sResult = System.IO.File.ReadAllText(Filepath);
                    }
                }
            }
            catch
            {
                bResult = false;
                sResult = string.Empty;
            }
            finally
            {
                if (System.IO.File.Exists(Filepath))
                {
                    System.IO.File.Delete(Filepath);
                }
            }
            xmlStringout = sResult;
            return bResult;
        }
        #endregion
    }
}

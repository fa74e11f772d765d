/*
 * Holds one journal line as flat get/set properties with no logic: the account and amounts
 * GetDetails loads, plus tax, AR/AP, apply, profit-center and currency data.
 * JournalEntries.GetDetails builds each line from a DataRow. It calls Accounts.GetDetails for
 * Account and then overwrites that account's Description with the text stored on the line. String
 * fields and the two lists start non-null. Account, GLAccountNumber, ARAccount, APAccount, Apply
 * and TaxObject start null, so code reading them must handle null.
 */
using System.Data.SqlClient;
using System.Collections.Generic;
using NorreLio.Integration.AP;
using NorreLio.Integration.AR;
using NorreLio.Classes;
using System.Windows.Forms;

namespace NorreLio.Integration.GL
{
    /// <summary>
    /// One line of a journal document. GetDetails sets only the account, amounts, comment and, for
    /// ENT and PRE, department, line number and reference; the tax, apply and currency fields are
    /// left for other code to fill.
    /// </summary>
    internal class JournalEntryLine
    {
        #region "fields"

        /// <summary>
        /// Loaded only for the ENT and PRE editions; elsewhere every line keeps 0, and list order
        /// follows the row order the lines query returned.
        /// </summary>
        private  int lineNumber;
        private Account account;
        /// <summary>
        /// 0 means both a null column and an edition that does not load it, so it cannot tell the
        /// two apart.
        /// </summary>
        private int department;
        private string reference = string.Empty;
        private string lineComment = string.Empty;
        /// <summary>
        /// Debit and credit come from separate columns, so a loaded line can hold amounts on both
        /// sides; nothing in this class compares them.
        /// </summary>
        private decimal debit;
        /// <summary>
        /// The foreign-currency amounts stay 0 after GetDetails, and no conversion with
        /// lineExchangeRate happens in this class.
        /// </summary>
        private decimal debitF;
        private decimal credit;
        private decimal creditF;
        private List<ProfitCenter> profitCenters = new List<ProfitCenter>();
        /// <summary>
        /// A string here, while GetTaxForGL returns the module as an int in TaxDef.TaxModule, so
        /// the two are not interchangeable without conversion.
        /// </summary>
        private string module = string.Empty;
        /// <summary>
        /// Holds a second Account object separate from account; GetDetails sets only account, so
        /// this stays null after a load.
        /// </summary>
        private Account glAccountNumber;
        private string applyDoc = string.Empty;
        private string taxCode = string.Empty;
        private string linecurrencyCode = string.Empty;
        /// <summary>
        /// Defaults to 1, meaning the line is treated as local currency until a rate is set.
        /// </summary>
        private decimal lineExchangeRate = 1;
        /// <summary>
        /// The customer and vendor links stay null after GetDetails.
        /// </summary>
        private Customer ARaccount;
        private Vendor APaccount;
        private ApplyDocument apply;
        private decimal lineLocalAmount;
        /// <summary>
        /// Kept apart from the debit and credit amounts; nothing here keeps the flags in step with
        /// them.
        /// </summary>
        private bool debitFlag;
        private bool creditFlag;
        private decimal lineAmountEXCL;
        private decimal lineTaxAmount;
        private string lineProjectName = string.Empty;
        private clTaxLine taxObject;
        private int lineTaxType;
        private decimal lineTaxTotal;
        /// <summary>
        /// GetTaxForGL and the GetGLTaxCodeList methods compare these two integers with
        /// PL_AccountClass.TaxAccounts. If the line's own class is a tax class, GetTaxForGL looks
        /// up its own GL number instead of the contra number. If either class is a tax class, the
        /// code lists drop the bitIncluded filter.
        /// </summary>
        private int lineAccountClassContra;
        private int lineAccountClass;
        /// <summary>
        /// Created with the line, so it is non-null unless a caller replaces it.
        /// </summary>
        private VendorApplyListFinal oJEAppliedList = new VendorApplyListFinal();
        /// <summary>
        /// Lines start as verified; code that checks them must clear the flag itself.
        /// </summary>
        private bool isVerified = true;

        #endregion

        #region "properties"

        public int LineNumber {
            get { return lineNumber; }
            set { lineNumber = value;}
        }
        public Account Account {
            get { return account; }
            set { account = value;}
        }
        public int Department {
            get { return department; }
            set { department = value;}
        }
        public string Reference {
            get { return reference; }
            set { reference = value;}
        }
        public string LineComment {
            get { return lineComment; }
            set { lineComment = value;}
        }
        public decimal Debit {
            get { return debit; }
            set { debit = value;}
        }
        public decimal DebitF {
            get { return debitF; }
            set { debitF = value;}
        }
        public decimal Credit {
            get { return credit; }
            set { credit = value;}
        }
        public decimal CreditF {
            get { return creditF; }
            set { creditF = value;}
        }
        public List<ProfitCenter> ProfitCenters
        {
            get { return profitCenters; }
            set { profitCenters = value; }
        }
        public string Module {
            get { return module; }
            set { module = value;}
        }
        public Account GLAccountNumber {
            get { return glAccountNumber; }
            set { glAccountNumber = value; }
        }
        public string ApplyDoc {
            get { return applyDoc; }
            set { applyDoc = value; }
        }
        public string TaxCode {
            get { return taxCode; }
            set { taxCode = value; }
        }
        public string LineCurrencyCode {
            get { return linecurrencyCode; }
            set { linecurrencyCode = value; }
        }
        public decimal LineExchangeRate {
            get { return lineExchangeRate; }
            set { lineExchangeRate = value; }
        }
        public Customer ARAccount {
            get { return ARaccount; }
            set { ARaccount = value; }
        }
        public Vendor APAccount {
            get { return APaccount; }
            set { APaccount = value; }
        }
        public ApplyDocument Apply {
            get { return apply; }
            set { apply = value; }
        }
        public decimal LineLocalAmount {
            get { return lineLocalAmount; }
            set { lineLocalAmount = value; }
        }
        public bool DebitFlag {
            get { return debitFlag; }
            set { debitFlag = value; }
        }
        public bool CreditFlag {
            get { return creditFlag; }
            set { creditFlag = value; }
        }
        public decimal LineAmountEXCL {
            get { return lineAmountEXCL; }
            set { lineAmountEXCL = value; }
        }
        public decimal LineTaxAmount {
            get { return lineTaxAmount; }
            set { lineTaxAmount = value; }
        }
        public string LineProjectName {
            get { return lineProjectName; }
            set { lineProjectName = value; }
        }
        public clTaxLine TaxObject {
            get { return taxObject; }
            set { taxObject = value; }
        }
        public int LineTaxType {
            get { return lineTaxType; }
            set { lineTaxType = value; }
        }
        public decimal LineTaxTotal {
            get { return lineTaxTotal; }
            set { lineTaxTotal = value; }
        }
        public int LineAccountClassContra {
            get { return lineAccountClassContra; }
            set { lineAccountClassContra = value; }
        }
        public int LineAccountClass {
            get { return lineAccountClass; }
            set { lineAccountClass = value; }
        }
        public VendorApplyListFinal OJEAppliedList
        {
            get { return oJEAppliedList; }
            set { oJEAppliedList = value; }
        }
        public bool IsVerified
        {
            get { return isVerified; }
            set { isVerified = value; }
        }

        private string formula = "";
        /// <summary>
        /// The getter returns the value last set, or "" if none was set.
        /// </summary>
        public string Formula
        {
            get { return formula; }
            set { formula = value; }
        }

        #endregion

    }

}

/*
 * Holds one general ledger account row in memory. Accounts.GetDetails creates it with the GL
 * number, fills each property from a tblAccounts column by position, and sets the Exists flag to
 * show whether the row was found. The class has no logic beyond plain get/set pairs over backing
 * fields. The field initializers are therefore the values callers see for anything the reader did
 * not fill, such as the edition-dependent columns. Two accounts are treated as equal when their GL
 * numbers match.
 */
using static NorreLio.Classes.mEnums;

namespace NorreLio.Integration.GL
{
    /// <summary>
    /// Exists is not declared here; it comes from Base, and GetDetails sets it from the reader's
    /// HasRows.
    /// </summary>
    internal class Account : Base
    {
        /// <summary>
        /// Starts as an empty string rather than null. GetDetails does not read it back from the
        /// row, so it keeps the number passed to the constructor, which is also the key used in the
        /// query.
        /// </summary>
        private string glNumber = "";

        private string description = string.Empty;

        /// <summary>
        /// Filled by casting the integer in column 2 straight to the enum. A cast accepts any int,
        /// so an out-of-range column value is stored as it is.
        /// </summary>
        private PL_AccountType accountType;

        private PL_GroupCode groupCode;

        private PL_AccountClass accountClass;

        private bool inActive;

        /// <summary>
        /// The four base-currency balances come from columns 6 to 9. Convert.ToDecimal throws on a
        /// DBNull column, so GetDetails expects these columns to be non-null.
        /// </summary>
        private decimal openBalance;

        private decimal balance;

        private decimal openBalanceLY;

        private decimal endBalanceLY;

        private bool isBankAccount;

        private bool recon;

        private bool inventory;

        private bool budget;

        private bool isUsed;

        private bool isUsedLY;

        private bool linkRetainedEarning;

        private bool linkCurrentEarning;

        private bool linkAP;

        private bool linkPurchaseDisc;

        private bool linkAR;

        private bool linkSalesDisc;

        private bool linkAssemblyCost;

        private bool linkAdjWriteOff;

        private bool isLinkedAccount;

        private bool defaultBank;

        private bool linkDeposit;

        private bool linkPrepayment;

        /// <summary>
        /// The six spare text fields come from columns 28 to 33 through Convert.ToString, which
        /// turns a DBNull column into an empty string, so they stay non-null after a load.
        /// </summary>
        private string field01 = string.Empty;

        private string field02 = string.Empty;

        private string field03 = string.Empty;

        private string field04 = string.Empty;

        private string field05 = string.Empty;

        private string field06 = string.Empty;

        /// <summary>
        /// This field and the ones below it are read from the row only when Common.Edition is ENT
        /// or PRE; on other editions they keep their initializers.
        /// </summary>
        private bool linkExchangeRate;

        /// <summary>
        /// Defaults to 1, not 0, so an account loaded on an edition that skips column 36 still
        /// reports 1.
        /// </summary>
        private int chequeNumber = 1;

        private string currencyCode = string.Empty;

        /// <summary>
        /// The F balances mirror the four base-currency balances above and are read from columns 38
        /// to 41 on ENT and PRE editions only; elsewhere they stay at zero.
        /// </summary>
        private decimal openBalanceF;

        private decimal balanceF;

        private decimal openBalanceLYF;

        private decimal endBalanceLYF;

        private bool linkGRV;

        /// <summary>
        /// Read from column 43 only when the edition check passes and Common.Release is Update_2;
        /// otherwise it stays false.
        /// </summary>
        private bool linkAddCost;
        public string GLNumber
        {
            get { return glNumber; }
            set { glNumber = value; }
        }

        public string Description
        {
            get { return description; }
            set { description = value; }
        }

        public PL_AccountType AccountType
        {
            get { return accountType; }
            set { accountType = value; }
        }

        public PL_GroupCode GroupCode
        {
            get { return groupCode; }
            set { groupCode = value; }
        }

        public PL_AccountClass AccountClass
        {
            get { return accountClass; }
            set { accountClass = value; }
        }

        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        public decimal OpenBalance
        {
            get { return openBalance; }
            set { openBalance = value; }
        }

        public decimal Balance
        {
            get { return balance; }
            set { balance = value; }
        }

        public decimal OpenBalanceLY
        {
            get { return openBalanceLY; }
            set { openBalanceLY = value; }
        }

        public decimal EndBalanceLY
        {
            get { return endBalanceLY; }
            set { endBalanceLY = value; }
        }

        public bool IsBankAccount
        {
            get { return isBankAccount; }
            set { isBankAccount = value; }
        }

        public bool Recon
        {
            get { return recon; }
            set { recon = value; }
        }

        public bool Inventory
        {
            get { return inventory; }
            set { inventory = value; }
        }

        public bool Budget
        {
            get { return budget; }
            set { budget = value; }
        }

        public bool IsUsed
        {
            get { return isUsed; }
            set { isUsed = value; }
        }

        public bool IsUsedLY
        {
            get { return isUsedLY; }
            set { isUsedLY = value; }
        }

        public bool LinkRetainedEarning
        {
            get { return linkRetainedEarning; }
            set { linkRetainedEarning = value; }
        }

        public bool LinkCurrentEarning
        {
            get { return linkCurrentEarning; }
            set { linkCurrentEarning = value; }
        }

        public bool LinkAP
        {
            get { return linkAP; }
            set { linkAP = value; }
        }

        public bool LinkPurchaseDisc
        {
            get { return linkPurchaseDisc; }
            set { linkPurchaseDisc = value; }
        }

        public bool LinkAR
        {
            get { return linkAR; }
            set { linkAR = value; }
        }

        public bool LinkSalesDisc
        {
            get { return linkSalesDisc; }
            set { linkSalesDisc = value; }
        }

        public bool LinkAssemblyCost
        {
            get { return linkAssemblyCost; }
            set { linkAssemblyCost = value; }
        }

        public bool LinkAdjWriteOff
        {
            get { return linkAdjWriteOff; }
            set { linkAdjWriteOff = value; }
        }

        public bool IsLinkedAccount
        {
            get { return isLinkedAccount; }
            set { isLinkedAccount = value; }
        }

        public bool DefaultBank
        {
            get { return defaultBank; }
            set { defaultBank = value; }
        }

        public bool LinkDeposit
        {
            get { return linkDeposit; }
            set { linkDeposit = value; }
        }

        public bool LinkPrepayment
        {
            get { return linkPrepayment; }
            set { linkPrepayment = value; }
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

        public bool LinkExchangeRate
        {
            get { return linkExchangeRate; }
            set { linkExchangeRate = value; }
        }

        /// <summary>
        /// Auto-property with no backing field, filled from column 35 under the same edition check
        /// as LinkExchangeRate.
        /// </summary>
        public bool AllowCenterAllocation { get; set; }

        public int ChequeNumber
        {
            get { return chequeNumber; }
            set { chequeNumber = value; }
        }

        public string CurrencyCode
        {
            get { return currencyCode; }
            set { currencyCode = value; }
        }

        public decimal OpenBalanceF
        {
            get { return openBalanceF; }
            set { openBalanceF = value; }
        }

        public decimal BalanceF
        {
            get { return balanceF; }
            set { balanceF = value; }
        }

        public decimal OpenBalanceLYF
        {
            get { return openBalanceLYF; }
            set { openBalanceLYF = value; }
        }

        public decimal EndBalanceLYF
        {
            get { return endBalanceLYF; }
            set { endBalanceLYF = value; }
        }

        public bool LinkGRV
        {
            get { return linkGRV; }
            set { linkGRV = value; }
        }

        public bool LinkAddCost
        {
            get { return linkAddCost; }
            set { linkAddCost = value; }
        }

        /// <summary>
        /// Leaves every field at its initializer: empty GL number and text, zero balances, false
        /// flags and a cheque number of 1.
        /// </summary>
        public Account()
        {
            
        }

        /// <summary>
        /// GetDetails uses this constructor both for its result and for the blank object it builds
        /// when the load fails.
        /// </summary>
        public Account(string glNumber)
        {
            GLNumber = glNumber;
        }

        /// <summary>
        /// Compares only the GL numbers with ordinal string equality, so two objects with different
        /// balances are still equal. The other account must not be null, since its property is read
        /// without a check.
        /// </summary>
        public bool Equals(Account other)
        {
            return GLNumber == other.GLNumber;
        }
    }
}

namespace NorreLio.Integration.GL
{
	/// <summary>
	/// Summary description for GeneralLedgerBalanceReportLines.
	/// </summary>
	internal class GeneralLedgerBalanceReportLines
	{
		public GeneralLedgerBalanceReportLines()
		{
		}

		/// <summary>
		/// Starts at zero and is never numbered by this class; the caller assigns it.
		/// </summary>
		int lineNumber = 0;
		/// <summary>
		/// Gets or sets the value of intLineNumber.
		/// </summary>
		public int LineNumber
		{
			get{ return this.lineNumber; }
			set{ this.lineNumber = value; }
		}

		/// <summary>
		/// Unlike the other ledger classes, Account starts null here, so callers must check it
		/// before use.
		/// </summary>
		Account account = null;
		/// <summary>
		/// Gets or sets the value of cAccount.
		/// </summary>
		public Account Account
		{
			get{ return this.account; }
			set{ this.account = value; }
		}

		string accountName = string.Empty;
		/// <summary>
		/// Gets or sets the value of strAccountName.
		/// </summary>
		public string AccountName
		{
			get{ return this.accountName; }
			set{ this.accountName = value; }
		}

		string accountNew = string.Empty;
		/// <summary>
		/// Gets or sets the value of strAccountNew.
		/// </summary>
		public string AccountNew
		{
			get{ return this.accountNew; }
			set{ this.accountNew = value; }
		}

	}// class
}// namespace

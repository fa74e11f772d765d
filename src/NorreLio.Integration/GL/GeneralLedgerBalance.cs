using System;

namespace NorreLio.Integration.GL
{
	/// <summary>
	/// Summary description for GeneralLedgerBalance.
	/// </summary>
	internal class GeneralLedgerBalance
	{
		public GeneralLedgerBalance()
		{
		}

		Account account = new Account();
		/// <summary>
		/// Gets or sets the value of Account.
		/// </summary>
		public Account Account
		{
			get{ return this.account; }
			set{ this.account = value; }
		}

		DocumentTypes documentType;
		/// <summary>
		/// Gets or sets the value of intType.
		/// </summary>
		public DocumentTypes DocumentType
		{
			get{ return this.documentType; }
			set{ this.documentType = value; }
		}
		
		string documentNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDocNumber.
		/// </summary>
		public string DocumentNumber
		{
			get{ return this.documentNumber; }
			set{ this.documentNumber = value; }
		}
		
		/// <summary>
		/// Set to today when the object is built and read-only afterwards, so it records the date
		/// of creation, not of the document.
		/// </summary>
		DateTime systemDate = DateTime.Today;
		/// <summary>
		/// Gets the value of dtmSystem.
		/// </summary>
		public DateTime SystemDate
		{
			get{ return this.systemDate; }
		}
		
		/// <summary>
		/// Common.DefaultDate marks the date dates as not set; AsAt and the journal range start the
		/// same way.
		/// </summary>
		DateTime documentDate = Common.DefaultDate;
		/// <summary>
		/// Gets or sets the value of dtmDocument.
		/// </summary>
		public DateTime DocumentDate
		{
			get{ return this.documentDate; }
			set{ this.documentDate = value; }
		}

		string userName = string.Empty;
		/// <summary>
		/// Gets or sets the value of strUserName.
		/// </summary>
		public string UserName
		{
			get{ return this.userName; }
			set{ this.userName = value; }
		}

		string options = string.Empty;
		/// <summary>
		/// Gets or sets the value of strOptions.
		/// </summary>
		public string Options
		{
			get{ return this.options; }
			set{ this.options = value; }
		}

		string sortedBy = string.Empty;
		/// <summary>
		/// Gets or sets the value of strSortedBy.
		/// </summary>
		public string SortedBy
		{
			get{ return this.sortedBy; }
			set{ this.sortedBy = value; }
		}

		DateTime asat = Common.DefaultDate;
		/// <summary>
		/// Gets or sets the value of dtmAsAt.
		/// </summary>
		public DateTime AsAt
		{
			get{ return this.asat; }
			set{ this.asat = value; }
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

		string filterJournalentries = string.Empty;
		/// <summary>
		/// Gets or sets the value of strFilterJournalentries.
		/// </summary>
		public string FilterJournalentries
		{
			get{ return this.filterJournalentries; }
			set{ this.filterJournalentries = value; }
		}

		string filterAccounts = string.Empty;
		/// <summary>
		/// Gets or sets the value of strFilterAccounts.
		/// </summary>
		public string FilterAccounts
		{
			get{ return this.filterAccounts; }
			set{ this.filterAccounts = value; }
		}

		/// <summary>
		/// Starts at zero; this class never changes it on its own.
		/// </summary>
		int unallocTransactions = 0;
		/// <summary>
		/// Gets or sets the value of intunallocTransactions.
		/// </summary>
		public int UnallocTransactions
		{
			get{ return this.unallocTransactions; }
			set{ this.unallocTransactions = value; }
		}

		/// <summary>
		/// The NudJourStart and NudJourEnd dates that follow go with this journal-range option.
		/// </summary>
		bool optJournalRange = false;
		/// <summary>
		/// Gets or sets the value of blnoptJournalRange.
		/// </summary>
		public bool OptJournalRange
		{
			get{ return this.optJournalRange; }
			set{ this.optJournalRange = value; }
		}

		string accountnew = string.Empty;
		/// <summary>
		/// Gets or sets the value of strAccountnew.
		/// </summary>
		public string AccountNew
		{
			get{ return this.accountnew; }
			set{ this.accountnew = value; }
		}

		DateTime nudJourStart = Common.DefaultDate;
		/// <summary>
		/// Gets or sets the value of dtmnudJourStart.
		/// </summary>
		public DateTime NudJourStart
		{
			get{ return this.nudJourStart; }
			set{ this.nudJourStart = value; }
		}

		DateTime nudJourEnd = Common.DefaultDate;
		/// <summary>
		/// Gets or sets the value of dtmnudJourEnd.
		/// </summary>
		public DateTime NudJourEnd
		{
			get{ return this.nudJourEnd; }
			set{ this.nudJourEnd = value; }
		}
	}// class
}// namespace

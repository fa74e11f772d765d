namespace NorreLio.Integration.GL
{
	/// <summary>
	/// Summary description for GeneralLedgerAccount.
	/// </summary>
	internal class GeneralLedgerAccount
	{
		public GeneralLedgerAccount()
		{
		}

		/// <summary>
		/// Starts as a new Account instead of null, so Account members can be read right away.
		/// </summary>
		Account account = new Account();
		/// <summary>
		/// Gets or sets the value of cAccount.
		/// </summary>
		public Account Account
		{
			get{ return this.account; }
			set{ this.account = value; }
		}

		/// <summary>
		/// No initializer, so this is the enum's zero value until set.
		/// </summary>
		DocumentTypes documentType;
		/// <summary>
		/// Gets or sets the value of intType.
		/// </summary>
		public DocumentTypes DocumentType
		{
			get{ return this.documentType; }
			set{ this.documentType = value; }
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

		/// <summary>
		/// Held as plain text, apart from the Account object.
		/// </summary>
		string accountNew = string.Empty;
		/// <summary>
		/// Gets or sets the value of strAccountNew.
		/// </summary>
		public string AccountNew
		{
			get{ return this.accountNew; }
			set{ this.accountNew = value; }
		}

		string description = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDescription.
		/// </summary>
		public string Description
		{
			get{ return this.description; }
			set{ this.description = value; }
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

	}// class
}// namespace

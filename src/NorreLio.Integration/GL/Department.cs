using System.Collections.Generic;

namespace NorreLio.Integration.GL
{
	/// <summary>
	/// Summary description for Department.
	/// </summary>
	internal class Department : Base
	{
		public Department()
		{
		}

		/// <summary>
		/// A department is identified by this number; Customer.Department holds the same kind of
		/// value.
		/// </summary>
		int dpt = 0;
		/// <summary>
		/// Gets or sets the value of intDpt.
		/// </summary>
		public int Dpt
		{
			get{ return this.dpt; }
			set{ this.dpt = value; }
		}

		string description = "";
		/// <summary>
		/// Gets or sets the value of strDescription.
		/// </summary>
		public string Description
		{
			get{ return this.description; }
			set{ this.description = value; }
		}

		/// <summary>
		/// The two earnings accounts have no initializer and stay null until assigned.
		/// </summary>
		Account retainedEarningsAccount;
		/// <summary>
		/// Gets or sets the value of cRetainedEarningsAccount.
		/// </summary>
		public Account RetainedEarningsAccount
		{
			get{ return this.retainedEarningsAccount; }
			set{ this.retainedEarningsAccount = value; }
		}

		Account currentEarningsAccount;
		/// <summary>
		/// Gets or sets the value of cCurrentEarningsAccount.
		/// </summary>
		public Account CurrentEarningsAccount
		{
			get{ return this.currentEarningsAccount; }
			set{ this.currentEarningsAccount = value; }
		}

		/// <summary>
		/// Starts as an empty list rather than null, so callers can add without checking.
		/// </summary>
		List<Account> accounts = new List<Account>();
		/// <summary>
		/// Gets or sets the value of cAccounts.
		/// </summary>
		public List<Account> Accounts
		{
			get{ return this.accounts; }
			set{ this.accounts = value; }
		}

		bool active = false;
		/// <summary>
		/// Gets or sets the value of blnActive.
		/// </summary>
		public bool Active
		{
			get{ return this.active; }
			set{ this.active = value; }
		}

	}// class
}// namespace

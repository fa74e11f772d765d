using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace NorreLio.Integration.AR
{
	/// <summary>
	/// Summary description for Customer.
	/// </summary>
	internal class Customer : Base
	{
		/// <summary>
		/// Leaves Number empty; Customers.GetDetails always uses the constructor that takes the
		/// customer number.
		/// </summary>
		public Customer()
		{
		}
		/// <summary>
		/// Initialises class parameters.
		/// </summary>
		/// <param name="customerNumber">The customer number.</param>
		public Customer(string customerNumber)
		{
			// Only Number is set here; every other field keeps its declared default until a loader
			// fills it.
			this.number = customerNumber;
		}

		/// <summary>
		/// Filled from the first column of tblCustomers, so it holds the stored key, while Number
		/// holds the value the caller searched with.
		/// </summary>
		string custName = string.Empty;
		/// <summary>
		/// Gets or sets the value of CustName.
		/// </summary>
		public string CustName
		{
			get{ return this.custName; }
			set{ this.custName = value; }
		}
		
		/// <summary>
		/// Customers.GetDetails upper-cases this only when no row is found, so a loaded customer
		/// keeps the caller's casing.
		/// </summary>
		string number = string.Empty;
		/// <summary>
		/// Gets or sets the customer number.
		/// </summary>
		public string Number
		{
			get{ return this.number; }
			set{ this.number = value; }
		}
		
		/// <summary>
		/// For a customer not in the database this is set to the upper-cased Number.
		/// </summary>
		string name = string.Empty;
		/// <summary>
		/// Gets or sets the value of strName.
		/// </summary>
		public string Name
		{
			get{ return this.name; }
			set{ this.name = value; }
		}
		
		string street1 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strStreet1.
		/// </summary>
		public string Street1
		{
			get { return this.street1; }
			set { this.street1 = value; }
		} 
		
		string street2 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strStreet2.
		/// </summary>
		public string Street2
		{
			get { return this.street2; }
			set { this.street2 = value; }
		}
		
		string suburb = string.Empty;
		/// <summary>
		/// Gets or sets the value of strSuburb.
		/// </summary>
		public string Suburb
		{
			get { return this.suburb; }
			set { this.suburb = value; }
		}
		
		string city = string.Empty;
		/// <summary>
		/// Gets or sets the value of csCity.
		/// </summary>
		public string City
		{
			get { return this.city; }
			set { this.city = value; }
		}
		
		string province = string.Empty;
		/// <summary>
		/// Gets or sets the value of strProvince.
		/// </summary>
		public string Province
		{
			get { return this.province; }
			set { this.province = value; }
		}
		
		string postal = string.Empty;
		/// <summary>
		/// Gets or sets the value of strPostal.
		/// </summary>
		public string Postal
		{
			get { return this.postal; }
			set { this.postal = value; }
		} 
		
		string phoneNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strPhoneNumber.
		/// </summary>
		public string PhoneNumber
		{
			get{ return this.phoneNumber; }
			set{ this.phoneNumber = value; }
		}
		
		string cellNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCellNumber.
		/// </summary>
		public string CellNumber
		{
			get{ return this.cellNumber; }
			set{ this.cellNumber = value; }
		}
		
		string faxNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strFaxNumber.
		/// </summary>
		public string FaxNumber
		{
			get{ return this.faxNumber; }
			set{ this.faxNumber = value; }
		}
		
		string emailMain = string.Empty;
		/// <summary>
		/// Gets or sets the value of strEmailMain.
		/// </summary>
		public string EmailMain
		{
			get{ return this.emailMain; }
			set{ this.emailMain = value; }
		}
		
		string vatNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strVATNumber.
		/// </summary>
		public string VATNumber
		{
			get{ return this.vatNumber; }
			set{ this.vatNumber = value; }
		}
		
		string ckNumber = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCKNumber.
		/// </summary>
		public string CKNumber
		{
			get{ return this.ckNumber; }
			set{ this.ckNumber = value; }
		}
		
		/// <summary>
		/// Balance, year-to-date and open-order amounts are read straight from the row and are
		/// never recalculated in this class.
		/// </summary>
		decimal balanceDue = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curBalance.
		/// </summary>
		public decimal BalanceDue
		{
			get{ return this.balanceDue; }
			set{ this.balanceDue = value; }
		}
		
		decimal ytdPurchases = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curYtdPurchases.
		/// </summary>
		public decimal YTDPurchases
		{
			get{ return this.ytdPurchases; }
			set{ this.ytdPurchases = value; }
		}
		
		decimal openOrders = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curOpenOrders.
		/// </summary>
		public decimal OpenOrders
		{
			get{ return this.openOrders; }
			set{ this.openOrders = value; }
		}
		
		/// <summary>
		/// EMAIL stands until a loaded row overwrites it; a new customer keeps it.
		/// </summary>
		private DeliveryMethods deliveryMethod = DeliveryMethods.EMAIL;
		/// <summary>
		/// Gets or sets the value of intDeliveryMethod.
		/// </summary>
		public DeliveryMethods DeliveryMethod
		{
			get{ return this.deliveryMethod; }
			set{ this.deliveryMethod = value; }
		}

		private string deliveryMethodCode = "";
		/// <summary>
		/// Gets or sets the value of strDelMethodCode.
		/// </summary>
		public string DeliveryMethodCode
		{
			get{ return this.deliveryMethodCode; }
			set{ this.deliveryMethodCode = value; }
		}
		
		/// <summary>
		/// Set only by the CreditControl, CreditLimit and InterestRate setters and never cleared,
		/// so any write to them counts, even one with the current value.
		/// </summary>
		bool isCreditInfoSet = false;
		/// <summary>
		/// Gets whether Credit related settings have been modified by the user.
		/// </summary>
		public bool IsCreditInfoSet
		{
			// Read-only: the flag can only be raised through the three credit setters.
			get{ return this.isCreditInfoSet; }
		}

		bool creditControl = false;
		/// <summary>
		/// Gets or sets the value of blnCreditControl.
		/// </summary>
		public bool CreditControl
		{
			get{ return this.creditControl; }
			set
			{
				this.creditControl = value;
				// Raising the flag here stops Customers.GetDetails from replacing the settings
				// with company defaults, so a loaded row always raises it.
				this.isCreditInfoSet = true;
			}
		}
		
		decimal creditLimit = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curCreditLimit.
		/// </summary>
		public decimal CreditLimit
		{
			get{ return this.creditLimit; }
			set
			{
				this.creditLimit = value;
				// A limit of zero still raises the flag; the loader then treats a zero limit
				// together with a zero interest rate as unset.
				this.isCreditInfoSet = true;
			}
		}
		
		/// <summary>
		/// Unlike the credit fields above, this setter does not raise IsCreditInfoSet.
		/// </summary>
		bool creditHold = false;
		/// <summary>
		/// Gets or sets the value of blnCreditHold.
		/// </summary>
		public bool CreditHold
		{
			get{ return this.creditHold; }
			set{ this.creditHold = value; }
		}
		
		bool inActive = false;
		/// <summary>
		/// Gets or sets the value of blnInactive.
		/// </summary>
		public bool InActive
		{
			get{ return this.inActive; }
			set{ this.inActive = value; }
		}
		
		/// <summary>
		/// Defaults to the moment the object is built; a loaded row replaces it.
		/// </summary>
		DateTime updated = DateTime.Now;
		/// <summary>
		/// Gets or sets the value of dtmUpdated.
		/// </summary>
		public DateTime Updated
		{
			get{ return this.updated; }
			set{ this.updated = value; }
		}
		
		string contact = string.Empty;
		/// <summary>
		/// Gets or sets the value of strContact.
		/// </summary>
		public string Contact
		{
			get{ return this.contact; }
			set{ this.contact = value; }
		}
        string contact2 = string.Empty;
        /// <summary>
        /// Gets or sets the value of strContact.
        /// </summary>
        public string Contact2
        {
            get { return this.contact2; }
            set { this.contact2 = value; }
        }

        string field01 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField01.
		/// </summary>
		public string Field01
		{
			get{ return this.field01; }
			set{ this.field01 = value; }
		}
		
		string field02 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField02.
		/// </summary>
		public string Field02
		{
			get{ return this.field02; }
			set{ this.field02 = value; }
		}
		
		string field03 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField03.
		/// </summary>
		public string Field03
		{
			get{ return this.field03; }
			set{ this.field03 = value; }
		}
		
		string field04 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField04.
		/// </summary>
		public string Field04
		{
			get{ return this.field04; }
			set{ this.field04 = value; }
		}
		
		string field05 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField05.
		/// </summary>
		public string Field05
		{
			get{ return this.field05; }
			set{ this.field05 = value; }
		}
		
		string field06 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField06.
		/// </summary>
		public string Field06
		{
			get{ return this.field06; }
			set{ this.field06 = value; }
		}
		
		string field07 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField07.
		/// </summary>
		public string Field07
		{
			get{ return this.field07; }
			set{ this.field07 = value; }
		}
		
		string field08 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField08.
		/// </summary>
		public string Field08
		{
			get{ return this.field08; }
			set{ this.field08 = value; }
		}
		
		string field09 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField09.
		/// </summary>
		public string Field09
		{
			get{ return this.field09; }
			set{ this.field09 = value; }
		}
		
		string field10 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField10.
		/// </summary>
		public string Field10
		{
			get{ return this.field10; }
			set{ this.field10 = value; }
		}
		
		string field11 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField11.
		/// </summary>
		public string Field11
		{
			get{ return this.field11; }
			set{ this.field11 = value; }
		}
		
		string field12 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strField12.
		/// </summary>
		public string Field12
		{
			get{ return this.field12; }
			set{ this.field12 = value; }
		}

		/// <summary>
		/// Empty until loaded; for a customer not in the database the loader fills it with the
		/// default receivables tax code or throws.
		/// </summary>
		string taxCode = string.Empty;
		/// <summary>
		/// Gets or sets the vat code to apply when checked.
		/// </summary>
		public string TaxCode
		{
			get{ return this.taxCode; }
			set{ this.taxCode = value; }
		}
		
        /// <summary>
        /// Defaults to today at midnight, unlike Updated, which keeps the time of day.
        /// </summary>
        DateTime since = DateTime.Today;
		/// <summary>
		/// Gets or sets the value of dtmSince.
		/// </summary>
		public DateTime Since
		{
			get{ return this.since; }
			set{ this.since = value; }
		}
		
		string notes = string.Empty;
		/// <summary>
		/// Gets or sets the value of strNotes.
		/// </summary>
		public string Notes
		{
			get{ return this.notes; }
			set{ this.notes = value; }
		}

		string pricelist = string.Empty;
		/// <summary>
		/// Gets or sets the value of strPriceList.
		/// </summary>
		public string Pricelist
		{
			get{ return this.pricelist; }
			set{ this.pricelist = value; }
		}

		/// <summary>
		/// Each new instance gets a fresh Guid; nothing in the loader reads one from the database,
		/// so two loads of one customer give different IDs.
		/// </summary>
		Guid id = Guid.NewGuid();
		/// <summary>
		/// Gets or sets the value of intID.
		/// </summary>
		public Guid ID
		{
			get{ return this.id; }
			set{ this.id = value; }
		}

		string country = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCountry.
		/// </summary>
		public string Country
		{
			get{ return this.country; }
			set{ this.country = value; }
		}

		decimal interestRate = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curInterestRate.
		/// </summary>
		public decimal InterestRate
		{
			get{ return this.interestRate; }
			set
			{
				// Interest rate changes count as credit settings too, so they also raise
				// IsCreditInfoSet.
				this.interestRate = value;
				this.isCreditInfoSet = true;
			}
		}

		/// <summary>
		/// Null until the loader fills it with the stored term or the default receivables term.
		/// </summary>
		Term term = null;
		/// <summary>
		/// Gets or sets the value of intTerm.
		/// </summary>
		public Term Term
		{
			get{ return this.term; }
			set{ this.term = value; }
		}

		int department = 0;
		/// <summary>
		/// Gets or sets the value of intDpt.
		/// </summary>
		public int Department
		{
			get{ return this.department; }
			set{ this.department = value; }
		}

		string currencyCode = string.Empty;
		/// <summary>
		/// Gets or sets the value of intCurrID.
		/// </summary>
		public string CurrencyCode
		{
			get{ return this.currencyCode; }
			set{ this.currencyCode = value; }
		}
		
		/// <summary>
		/// The F-suffixed amounts mirror BalanceDue, YTDPurchases and OpenOrders; the loader shown
		/// never fills them, so they stay zero.
		/// </summary>
		decimal balanceDueF = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curBalanceF.
		/// </summary>
		public decimal BalanceDueF
		{
			get{ return this.balanceDueF; }
			set{ this.balanceDueF = value; }
		}
		
		decimal ytdPurchasesF = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curYtdPurchaseF.
		/// </summary>
		public decimal YTDPurchasesF
		{
			get{ return this.ytdPurchasesF; }
			set{ this.ytdPurchasesF = value; }
		}
		
		decimal openOrdersF = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curOpenOrdersF.
		/// </summary>
		public decimal OpenOrdersF
		{
			get{ return this.openOrdersF; }
			set{ this.openOrdersF = value; }
		}

		string emailInvoices = string.Empty;
		/// <summary>
		/// Gets or sets the value of strEmailInvoices.
		/// </summary>
		public string EmailInvoices
		{
			get{ return this.emailInvoices; }
			set{ this.emailInvoices = value; }
		}

		string emailStatements = string.Empty;
		/// <summary>
		/// Gets or sets the value of strEmailStatements.
		/// </summary>
		public string EmailStatements
		{
			get{ return this.emailStatements; }
			set{ this.emailStatements = value; }
		}

		/// <summary>
		/// Stays null for a customer not in the database, since only the existing-row branch looks
		/// up a category.
		/// </summary>
		Category category = null;
		/// <summary>
		/// Gets or sets the value of CategoryID.
		/// </summary>
		public Category Category
		{
			get{ return this.category; }
			set{ this.category = value; }
		}

		string countryCode = string.Empty;
		/// <summary>
		/// Gets or sets the value of CountryCode.
		/// </summary>
		public string CountryCode
		{
			get{ return this.countryCode; }
			set{ this.countryCode = value; }
		}

		TenderType tenderType = null;
		/// <summary>
		/// Gets or sets the value of TenderType.
		/// </summary>
		public TenderType TenderType
		{
			get{ return this.tenderType; }
			set{ this.tenderType = value; }
		}

		decimal tradeDiscount = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of dblTradeDiscount.
		/// </summary>
		public decimal TradeDiscount
		{
			get{ return this.tradeDiscount; }
			set{ this.tradeDiscount = value; }
		}

		decimal creditLimitOverride = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of curCreditLimitOverride.
		/// </summary>
		public decimal CreditLimitOverride
		{
			get{ return this.creditLimitOverride; }
			set{ this.creditLimitOverride = value; }
		}

		/// <summary>
		/// Defaults to Common.DefaultDate and is loaded only under Release Update_2.
		/// </summary>
		DateTime creditLimitExpiryDate = Common.DefaultDate;
		/// <summary>
		/// Gets or sets the value of dtmCreditLimitExpiryDate.
		/// </summary>
		public DateTime CreditLimitExpiryDate
		{
			get{ return this.creditLimitExpiryDate; }
			set{ this.creditLimitExpiryDate = value; }
		}

		/// <summary>
		/// No initializer, so this is the enum's zero value until an Update_2 row sets it.
		/// </summary>
		Classes.mEnums.PL_ARPartialBackorders allowPartialBackOrders;
		/// <summary>
		/// Gets or sets the value of intAllowPartialBackOrders.
		/// </summary>
		public Classes.mEnums.PL_ARPartialBackorders AllowPartialBackOrders
		{
			get{ return this.allowPartialBackOrders; }
			set{ this.allowPartialBackOrders = value; }
		}

		bool withHoldingTax = false;
		/// <summary>
		/// Gets or sets the value of blnWithHoldingTax.
		/// </summary>
		public bool WithHoldingTax
		{
			get{ return this.withHoldingTax; }
			set{ this.withHoldingTax = value; }
		}

		string withHoldingTaxCode = string.Empty;
		/// <summary>
		/// Gets or sets the value of strWithHoldingTaxCode.
		/// </summary>
		public string WithHoldingTaxCode
		{
			get{ return this.withHoldingTaxCode; }
			set{ this.withHoldingTaxCode = value; }
		}

		string documentNameINV = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDocumentNameINV.
		/// </summary>
		public string DocumentNameINV
		{
			get{ return this.documentNameINV; }
			set{ this.documentNameINV = value; }
		}

		string documentNameORD = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDocumentNameORD.
		/// </summary>
		public string DocumentNameORD
		{
			get{ return this.documentNameORD; }
			set{ this.documentNameORD = value; }
		}

		bool matrixDiscountUse = false;
		/// <summary>
		/// Gets or sets the value of blnUseMatrixDiscounts.
		/// </summary>
		public bool MatrixDiscountUsed
		{
			get{ return this.matrixDiscountUse; }
			set{ this.matrixDiscountUse = value; }
		}

		/// <summary>
		/// "DEFAULT" stands unless an Update_2 row supplies a name.
		/// </summary>
		string matrixDiscountName = "DEFAULT";
		/// <summary>
		/// Gets or sets the value of strMatrixDiscountName.
		/// </summary>
		public string MatrixDiscountName
		{
			get{ return this.matrixDiscountName; }
			set{ this.matrixDiscountName = value; }
		}
		
		string parentCustomer = "";
		/// <summary>
		/// Gets or sets the value of strParentCustomer.
		/// </summary>
		public string ParentCustomer
		{
			get{ return this.parentCustomer; }
			set{ this.parentCustomer = value; }
		}
		
		/// <summary>
		/// No initializer, so this starts null, and the loader also stores null for a DBNull
		/// column.
		/// </summary>
		string contractPricingName;
		/// <summary>
		/// Gets or sets the value of strContractPricingName.
		/// </summary>
		public string ContractPricingName
		{
			get{ return this.contractPricingName; }
			set{ this.contractPricingName = value; }
		}
		
		bool invoiceWorkflowNew = false;
		/// <summary>
		/// Gets or sets the value of blnInvoiceWorkflowNEW.
		/// </summary>
		public bool InvoiceWorkflowNew
		{
			get{ return this.invoiceWorkflowNew; }
			set{ this.invoiceWorkflowNew = value; }
		}
		
		bool invoiceWorkflowDA = false;
		/// <summary>
		/// Gets or sets the value of blnInvoiceWorkflowDA.
		/// </summary>
		public bool InvoiceWorkflowDA
		{
			get{ return this.invoiceWorkflowDA; }
			set{ this.invoiceWorkflowDA = value; }
		}
		
		bool invoiceWorkflowSO = false;
		/// <summary>
		/// Gets or sets the value of blnInvoiceWorkflowSO.
		/// </summary>
		public bool InvoiceWorkflowSO
		{
			get{ return this.invoiceWorkflowSO; }
			set{ this.invoiceWorkflowSO = value; }
		}
		
		string webSite = string.Empty;
		/// <summary>
		/// Gets or sets the value of strWebsite.
		/// </summary>
		public string WebSite
		{
			get{ return this.webSite; }
			set{ this.webSite = value; }
		}
		
		private Classes.clTaxExemptions taxExemptions;
		/// <summary>
		/// Gets or sets the customer Tax Exemptions.
		/// </summary>
		public Classes.clTaxExemptions TaxExemptions
		{
			get{ return this.taxExemptions; }
			set{ this.taxExemptions = value; }
		}

		/// <summary>
		/// Starts empty; only Customers.GetDetailsExt adds to it.
		/// </summary>
		List<CustomerShippingLocation> shippingLocations = new List<CustomerShippingLocation>();
		/// <summary>
		/// Gets or sets the value of cCustomerShippingLocations.
		/// </summary>
		public List<CustomerShippingLocation> ShippingLocations
		{
			get{ return this.shippingLocations; }
			set{ this.shippingLocations = value; }
		}

		string emailOso = "";
		/// <summary>
		/// Gets or sets the value of strEmailOSO.
		/// </summary>
		public string EmailOso
		{
			get{ return this.emailOso; }
			set{ this.emailOso = value; }
		}
		
		int naprintMethod = 0;
		/// <summary>
		/// Gets or sets the natural setting for the print command on statements.
		/// </summary>
		public int NAPrintMethod
		{
			get{ return this.naprintMethod; }
			set{ this.naprintMethod = value; }
		}

		string accountGLNumberAR = string.Empty;
		/// <summary>
		/// Gets or sets the value of intGLNumberAR, the customer's own receivables account; empty
		/// means the linked account.
		/// </summary>
		public string AccountGLNumberAR
		{
			get{ return this.accountGLNumberAR; }
			set{ this.accountGLNumberAR = value; }
		}

		string accountGLNumberDeposit = string.Empty;
		/// <summary>
		/// Gets or sets the value of intGLNumberDeposit, the customer's own deposit account.
		/// </summary>
		public string AccountGLNumberDeposit
		{
			get{ return this.accountGLNumberDeposit; }
			set{ this.accountGLNumberDeposit = value; }
		}

		SalesPerson salesPerson = null;
		/// <summary>
		/// Gets or sets the customer's sales person (tblCustomerSales).
		/// </summary>
		public SalesPerson SalesPerson
		{
			get{ return this.salesPerson; }
			set{ this.salesPerson = value; }
		}

	}// class
}// namespace

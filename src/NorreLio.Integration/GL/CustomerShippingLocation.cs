namespace NorreLio.Integration.AR
{
	/// <summary>
	/// Summary description for CustomerShippingLocation.
	/// </summary>
	internal class CustomerShippingLocation
	{
		/// <summary>
		/// Initializes the class parameters.
		/// </summary>
		public CustomerShippingLocation()
		{
		}

		/// <summary>
		/// Built by Customers.GetDetailsExt from one tblCustomerLoc row each, skipping the row's
		/// first column.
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
			get{ return this.street1; }
			set{ this.street1 = value; }
		}
		
		string street2 = string.Empty;
		/// <summary>
		/// Gets or sets the value of strStreet2.
		/// </summary>
		public string Street2
		{
			get{ return this.street2; }
			set{ this.street2 = value; }
		}
		
		string city = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCity.
		/// </summary>
		public string City
		{
			get{ return this.city; }
			set{ this.city = value; }
		}
		
		string province = string.Empty;
		/// <summary>
		/// Gets or sets the value of strProvince.
		/// </summary>
		public string Province
		{
			get{ return this.province; }
			set{ this.province = value; }
		}
		
		string postal = string.Empty;
		/// <summary>
		/// Gets or sets the value of strPostal.
		/// </summary>
		public string Postal
		{
			get{ return this.postal; }
			set{ this.postal = value; }
		}
		
		/// <summary>
		/// Read only when Common.DatabaseVersion is above 1279; otherwise this stays empty.
		/// </summary>
		string number = string.Empty;
		/// <summary>
		/// Gets or sets the value of strNumber.
		/// </summary>
		public string Number
		{
			get{ return this.number; }
			set{ this.number = value; }
		}
		
		string delMethodCode = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDelMethodCode.
		/// </summary>
		public string DelMethodCode
		{
			get{ return this.delMethodCode; }
			set{ this.delMethodCode = value; }
		}

		decimal distance = decimal.Zero;
		/// <summary>
		/// Gets or sets the value of dblDistance.
		/// </summary>
		public decimal Distance
		{
			get{ return this.distance; }
			set{ this.distance = value; }
		}

		/// <summary>
		/// Not a stored column: filled afterwards from CountryCode through
		/// Countries.GetCountryName.
		/// </summary>
		string country = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCountry.
		/// </summary>
		public string Country
		{
			get{ return this.country; }
			set{ this.country = value; }
		}

		string deliveryRoute = string.Empty;
		/// <summary>
		/// Gets or sets the value of strDeliveryRoute.
		/// </summary>
		public string DeliveryRoute
		{
			get{ return this.deliveryRoute; }
			set{ this.deliveryRoute = value; }
		}

		/// <summary>
		/// Stays empty when the column is DBNull, and that empty code is still passed to the
		/// country lookup.
		/// </summary>
		string countryCode = string.Empty;
		/// <summary>
		/// Gets or sets the value of strCountryCode.
		/// </summary>
		public string CountryCode
		{
			get{ return this.countryCode; }
			set{ this.countryCode = value; }
		}

		SalesPerson salesPerson = null;
		/// <summary>
		/// Gets or sets the sales person of this location; null when none is stored.
		/// </summary>
		public SalesPerson SalesPerson
		{
			get{ return this.salesPerson; }
			set{ this.salesPerson = value; }
		}

	}// class
}// namespace

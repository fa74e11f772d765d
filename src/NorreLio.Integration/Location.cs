/*
 * Holds the settings of one inventory location: its name, its description, whether it is the
 * default, its location type, and four flags named for customer sales, customer returns, vendor
 * receipts and vendor returns.
 */
using System;

namespace NorreLio.Integration
{
    class Location
    {
        private string name = string.Empty;
        private string description = string.Empty;
        private bool isDefault = false;
        private NorreLio.Classes.mEnums.PL_InvLocationTypes type;
        /// <summary>
        /// The four flags start true and the strings start empty, so a new Location has all four
        /// enabled until they are set otherwise. The type field starts at the enum's zero value.
        /// </summary>
        private bool custSales=true;
        private bool custReturn=true;
        private bool vendReceive=true;
        private bool vendReturn=true;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        public string Description
        {
            get { return description; }
            set { description = value; }
        }
        public Boolean IsDefault
        {
            get { return isDefault; }
            set { isDefault = value; }
        }
        public NorreLio.Classes.mEnums.PL_InvLocationTypes Type
        {
            get { return type; }
            set { type = value; }
        }
        public bool CustSales
        {
            get { return custSales; }
            set { custSales = value; }
        }
        public bool CustReturn
        {
            get { return custReturn; }
            set { custReturn = value; }
        }
        public bool VendReceive
        {
            get { return vendReceive; }
            set { vendReceive = value; }
        }
        public bool VendReturn
        {
            get { return vendReturn; }
            set { vendReturn = value; }
        }
    }
}

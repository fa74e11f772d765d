/*
 * Defines the in-memory form of one tblInvCat row, adding a name, description, inactive flag and
 * minimum-margin settings to the status fields inherited from Base. Defaults are empty strings,
 * false, zero and NotToAlert.
 */
namespace NorreLio.Integration
{
    internal class Category : NorreLio.Integration.Base
    {
        private string name = string.Empty;
        public string Name
        {
            get { return name; }
            set { name = value; }
        }
        private string description = string.Empty;
        public string Description
        {
            get { return description; }
            set { description = value; }
        }
        private bool inActive = false;
        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }
        /// <summary>
        /// Categories fills the three margin fields only under Release.Update_2; otherwise they
        /// keep their defaults.
        /// </summary>
        private decimal minimumMarginPerc = 0;
        public decimal MinimumMarginPerc
        {
            get { return minimumMarginPerc; }
            set { minimumMarginPerc = value; }
        }
        private bool useMinimumMarginPerc = false;
        public bool UseMinimumMarginPerc
        {
            get { return useMinimumMarginPerc; }
            set { useMinimumMarginPerc = value; }
        }
        private NorreLio.Classes.mEnums.PL_InvAlertOnMinMarginPerc minimumMarginAction = NorreLio.Classes.mEnums.PL_InvAlertOnMinMarginPerc.NotToAlert;
        public NorreLio.Classes.mEnums.PL_InvAlertOnMinMarginPerc MinimumMarginAction
        {
            get { return minimumMarginAction; }
            set { minimumMarginAction = value; }
        }

        public Category() { }
        /// <summary>
        /// Sets only the name, so a lookup that finds nothing still returns the requested name.
        /// </summary>
        public Category(string categoryName)
        {
            this.name = categoryName;
        }
    }
}

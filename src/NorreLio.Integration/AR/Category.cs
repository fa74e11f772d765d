/*
 * Holds one tblCustomerCat row in memory as settable properties. The Exists flag that Categories
 * sets is inherited from Base. The fields after InActive are filled only by GetDetails under
 * Release.Update_2, and Save never writes them.
 */
namespace NorreLio.Integration.AR
{
    class Category : Base
    {
        #region Constructors

        public Category() : base()
        {

        }

        /// <summary>
        /// Only the name is set here, so every other field keeps its default until a reader fills
        /// it.
        /// </summary>
        public Category(string categoryName) : base()
        {
            name = categoryName;
        }

        #endregion Constructors
        #region Fields

        /// <summary>
        /// An unfound or partly read category has these defaults: empty strings, false and 0.00.
        /// </summary>
        private string name = string.Empty;
        private string description = string.Empty;
        private bool inActive = false;
        private bool isHP = false;
        private decimal isDefDep = 0.00M;
        private decimal isDefIns = 0.00M;
        private decimal isDefFinChrge = 0.00M;
        private string installSaleFC = string.Empty;
        private string installSaleTaxCode = string.Empty;
        /// <summary>
        /// Stays 0.00 when the database column is NULL.
        /// </summary>
        private decimal arrPenalty = 0.00M;

        #endregion Fields
        #region Properties

        public string Name { get { return name; } set { name = value; } }
        public string Description { get { return description; } set { description = value; } }
        public bool InActive { get { return inActive; } set { inActive = value; } }
        public bool IsHP { get { return isHP; } set { isHP = value; } }
        public decimal ISDefDep { get { return isDefDep; } set { isDefDep = value; } }
        public decimal ISDefIns { get { return isDefIns; } set { isDefIns = value; } }
        public decimal ISDefFinChrge { get { return isDefFinChrge; } set { isDefFinChrge = value; } }
        public string InstallSaleFC { get { return installSaleFC; } set { installSaleFC = value; } }
        public string InstallSaleTaxCode { get { return installSaleTaxCode; } set { installSaleTaxCode = value; } }
        public decimal ArrPenalty { get { return arrPenalty; } set { arrPenalty = value; } }

        #endregion Properties
    }
}

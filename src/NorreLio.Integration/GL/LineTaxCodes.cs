/*
 * Carries one tax code and its description, filled row by row by
 * JournalEntries.GetGLTaxCodeListForAP and GetGLTaxCodeListForAR. Both values start as empty
 * strings and are stored exactly as set.
 */
namespace NorreLio.Integration.GL
{
    internal class LineTaxCodes
    {
        #region "fields"

        private string code = string.Empty;
        private string description = string.Empty;

        #endregion

        #region "properties"

        public string Code
        {
            set { code = value; }
            get { return code; }
        }

        public string Description
        {
            set { description = value; }
            get { return description; }
        }

        #endregion

    }

}

/*
 * A plain holder pairing a tax code and description with a user name and a document type. The
 * strings start empty, and nothing is validated or derived.
 */
using NorreLio.Classes;

namespace NorreLio.Integration.GL
{
    internal class SalesTax
    {
        private string userName = string.Empty;
        private string taxcode = string.Empty;
        private string description = string.Empty;
        private DocumentTypes documentType;

        public DocumentTypes DocumentType
        {
            get { return documentType; }
            set { documentType = value; }
        }
        
        public string UserName
        {
            get { return userName; }
            set { userName = value; }
        }

        public string TaxCode
        {
            get { return taxcode; }
            set { taxcode = value; }
        }

        public string Description
        {
            get { return description; }
            set { description = value; }
        }
    }
}

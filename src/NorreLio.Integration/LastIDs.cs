/*
 * Keeps the last-used number for each document type, turns it into the next formatted document
 * number and writes that number back to the tblLastIDs table. GenerateDocumentNumber picks a
 * prefix and counter by document type, adds one and zero-pads the digits. It does not change the
 * counter property, so the caller gets the new value through numberUsed and must pass it, with the
 * same document type, to Save. Save maps the type to a column and runs the update on the caller's
 * connection and transaction. Both methods throw on any document type their switch does not list.
 */
using System;
using System.Data.SqlClient;

using System.Data;


namespace NorreLio.Integration 
{
    class LastIDs
    {
        /// <summary>
        /// Prefixes go in front of generated numbers, and several differ from the member name: SI
        /// uses IN, SQ uses QU, PQ uses RQ, FHQ uses QS and GV uses GR. DP, TK, SH and MS have no
        /// case in GenerateDocumentNumber, so it never uses them.
        /// </summary>
        private const string SIPrefix = "IN";
        private const string SOPrefix = "SO";
        private const string SQPrefix = "QU";
        private const string PIPrefix = "PI";
        private const string POPrefix = "PO";
        private const string RCPrefix = "RC";
        private const string DPPrefix = "DP";
        private const string JEPrefix = "JE";
        private const string CNPrefix = "CN";
        private const string DNPrefix = "DN";
        private const string PQPrefix = "RQ";
        private const string FHQPrefix = "QS";
        private const string GVPrefix = "GR";
        private const string PYPrefix = "PY";
        private const string TKPrefix = "TK";
        private const string SHPrefix = "SH";
        private const string MSPrefix = "MS";
        private const string CRPrefix = "CR";
        private const string RFQPrefix = "RF";
        private const string PSPrefix = "PS";
        private bool populated;

        /// <summary>
        /// Neither method shown here reads or sets Populated, and it starts false.
        /// </summary>
        public bool Populated
        {
            get { return populated; }
            set { populated = value; }
        }

        /// <summary>
        /// Last Sales Invoice Number
        /// </summary>
        public Int64 SINumber { get; set; }

        /// <summary>
        /// Last Sales Order Number
        /// </summary>
        public Int64 SONumber { get; set; }

        /// <summary>
        /// Last Sales Quote Number
        /// </summary>
        public Int64 SQNumber { get; set; }

        /// <summary>
        /// Last Purchase Invoice Number
        /// </summary>
        public Int64 PINumber { get; set; }

        /// <summary>
        /// Last Purchase Order Number
        /// </summary>
        public Int64 PONumber { get; set; }

        /// <summary>
        /// Last Purchase Order Receipt Number
        /// </summary>
        public Int64 RCNumber { get; set; }

        /// <summary>
        /// Last Deposit Number
        /// </summary>
        public Int64 DPNumber { get; set; }

        /// <summary>
        /// Last Journal Entry Number
        /// </summary>
        public Int64 JENumber { get; set; }

        /// <summary>
        /// Last Customer Credit Memo Number
        /// </summary>
        public Int64 CNNumber { get; set; }

        /// <summary>
        /// Last Vendor Debit Memo Number
        /// </summary>
        public Int64 DNNumber { get; set; }

        /// <summary>
        /// Last Purchase Quote Number
        /// </summary>
        public Int64 PQNumber { get; set; }

        /// <summary>
        /// Last FHQ number
        /// </summary>
        public Int64 FHQNumber { get; set; }

        /// <summary>
        /// Last Gift Voucher Number (for Sales)
        /// </summary>
        public Int64 GVNumber { get; set; }

        /// <summary>
        /// Last Time Ticket Number (for Service Jobs)
        /// </summary>
        public Int64 TKNumber { get; set; }

        /// <summary>
        /// Last Shipment Number
        /// </summary>
        public Int64 SHNumber { get; set; }

        /// <summary>
        /// Last MinMax Stock Control Movement Number
        /// </summary>
        public Int64 MSNumber { get; set; }

        /// <summary>
        /// Last Customer Receipt Number
        /// </summary>
        public Int64 CRNumber { get; set; }

        /// <summary>
        /// Last Payment (AP) Number
        /// </summary>
        public Int64 PYNumber { get; set; }

        /// <summary>
        /// Last Cashbook (GL) Number
        /// </summary>
        public Int64 CBNumber { get; set; }

        /// <summary>
        /// Last Production Order Number
        /// </summary>
        public Int64 PRONumber { get; set; }

        /// <summary>
        /// Last BOM Number
        /// </summary>
        public Int64 BMNumber { get; set; }

        /// <summary>
        /// Last BOM Issue Number
        /// </summary>
        public Int64 BMINumber { get; set; }


        /// <summary>
        /// Counters for the RFQ and PS document types, which GenerateDocumentNumber pairs with the
        /// prefixes RF and PS.
        /// </summary>
        public Int64 RFQNumber { get; set; }

        public Int64 PSNumber { get; set; }


        #region Constructors

        /// <summary>
        /// CBNumber, PRONumber, BMNumber and BMINumber are not listed, but Int64 properties already
        /// start at 0, so every counter begins at 0.
        /// </summary>
        public LastIDs()
        {
            SINumber = 0;
            SONumber = 0;
            SQNumber = 0;
            PINumber = 0;
            PONumber = 0;
            RCNumber = 0;
            DPNumber = 0;
            JENumber = 0;
            CNNumber = 0;
            DNNumber = 0;
            PQNumber = 0;
            FHQNumber = 0;
            GVNumber = 0;
            TKNumber = 0;
            SHNumber = 0;
            MSNumber = 0;
            CRNumber = 0;
            RFQNumber = 0;
            PSNumber = 0;
        }


        #endregion

        #region internal Methods

        /// <summary>
        /// Reads the stored counter for documentType, adds one and returns the prefix, a hyphen,
        /// then the number left-padded with zeros to nine digits. numberUsed returns the
        /// incremented value while the property keeps its old value, so two calls without updating
        /// the property give the same number.
        /// </summary>
        internal string GenerateDocumentNumber(DocumentTypes  documentType,  out long numberUsed)
        {
            string prefix = string.Empty;
            long number = 0;

            // Only the listed types have a prefix and counter, and any other DocumentTypes value
            // throws. Because of this, counters such as TKNumber or SHNumber are never used here.
            switch (documentType)
            {
                case DocumentTypes.SFHQ :
                    prefix = LastIDs.FHQPrefix;
                    number = this.FHQNumber;
                    break;
                case DocumentTypes.SQ :
                    prefix = LastIDs.SQPrefix;
                    number = this.SQNumber;
                    break;
                case DocumentTypes.SO :
                    prefix = LastIDs.SOPrefix;
                    number = this.SONumber;
                    break;
                case DocumentTypes.SI :
                    prefix = LastIDs.SIPrefix;
                    number = this.SINumber;
                    break;
                case DocumentTypes.CN :
                    prefix = LastIDs.CNPrefix;
                    number = this.CNNumber;
                    break;
                case DocumentTypes.PQ :
                    prefix = LastIDs.PQPrefix;
                    number = this.PQNumber;
                    break;
                case DocumentTypes.PO :
                    prefix = LastIDs.POPrefix;
                    number = this.PONumber;
                    break;
                case DocumentTypes.PI :
                    prefix = LastIDs.PIPrefix;
                    number = this.PINumber;
                    break;
                case DocumentTypes.DN :
                    prefix = LastIDs.DNPrefix;
                    number = this.DNNumber;
                    break;
                case DocumentTypes.CR:
                    prefix = LastIDs.CRPrefix;
                    number = this.CRNumber;
                    break;
                case DocumentTypes.RC :
                    prefix = LastIDs.RCPrefix;
                    number = this.RCNumber;
                    break;
                case DocumentTypes.JE :
                    prefix = LastIDs.JEPrefix;
                    number = this.JENumber;
                    break;
                case DocumentTypes.RFQ :
                    prefix = LastIDs.RFQPrefix;
                    number = this.RFQNumber;
                    break;
                case DocumentTypes.PS :
                    prefix = LastIDs.PSPrefix;
                    number = this.PSNumber;
                    break;


                case DocumentTypes.GV:
                    prefix = LastIDs.GVPrefix;
                    number = this.GVNumber;                    
                    break;
                case DocumentTypes.PY:
                    prefix = LastIDs.PYPrefix;
                    number = this.PYNumber;
                    break;
              
                default:
                    throw new Exception("Document Type could not be found.");



            }
          
            // Only the local copy is incremented; the counter property is left as it was.
            number++;
            string documentNumber = string.Empty;

            string zeroPrefix = string.Empty;
            // Adds 9 minus the digit count of zeros. For example, with SFHQ a counter of 41
            // becomes 42, which has two digits, so seven zeros give "QS-0000000042". At nine or
            // more digits the loop runs zero times, so 1234567890 gives ten digits with no
            // padding.
            for (int i = 1; i <= (9 - Convert.ToString(number).Length); i++)
            {
                zeroPrefix += "0";
            }

            documentNumber = string.Format("{0}-{1}{2}", prefix, zeroPrefix, number);

            numberUsed = number;
            return documentNumber;
        }

        /// <summary>
        /// Writes numberUsed into the tblLastIDs column for documentType, normally the value
        /// GenerateDocumentNumber returned for that same type. The connection and transaction are
        /// passed by ref but never reassigned here.
        /// </summary>
        internal void Save(long numberUsed, ref SqlConnection connection, ref SqlTransaction transaction, DocumentTypes documentType)
        {
            // Records whether this method opened the connection. Only then is it closed in
            // finally, so a connection the caller already had open, for example with an active
            // transaction, stays open.
            bool close = true;

            try
            {

                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                string fieldToUpdate = string.Empty;

                // The types listed here match those in GenerateDocumentNumber's switch, so any
                // type that can be generated can also be saved. When a type is added, both
                // switches must be kept in step.
                switch (documentType)
                {
                    case DocumentTypes.SFHQ:
                        fieldToUpdate = "lngQuSysNumber";
                        break;
                    case DocumentTypes.SQ:
                        fieldToUpdate = "lngQuoteNumber";
                        break;
                    case DocumentTypes.SO:
                      fieldToUpdate="lngSONumber"  ;
                         break;
                    case DocumentTypes.SI:
                        fieldToUpdate =   "lngInvNumber";
                          break;
                    case DocumentTypes.CN:
                        fieldToUpdate="lngCNNumber";
                        break;
                    case DocumentTypes.PQ:
                        fieldToUpdate="lngRQNumber";
                        break;
                    case DocumentTypes.PO:
                        fieldToUpdate="lngPONumber" ;
                        break;
                    case DocumentTypes.PI:
                        fieldToUpdate = "lngPINumber";
                        break;
                    case DocumentTypes.DN:
                        fieldToUpdate = "lngDNNumber";
                        break;
                    case DocumentTypes.CR:
                        fieldToUpdate = "lngCRNumber";
                        break;
                    case DocumentTypes.RC:
                         fieldToUpdate = "lngRCNumber";
                        break;
                    case DocumentTypes.JE:
                        fieldToUpdate = "lngJENumber";
                        break;

                    case DocumentTypes.RFQ:
                        fieldToUpdate = "lngRFQNumber";
                        break;

                    case DocumentTypes.PS:
                        fieldToUpdate = "lngPSNumber";
                        break;

                    case DocumentTypes.GV:
                        fieldToUpdate = "lngGVNumber";
                        break;                   
                    case DocumentTypes.PY:
                        fieldToUpdate = "lngPYNumber";
                        break;
                  
                    default:
                        throw new Exception("Document Type could not be found.");
                }

                if (fieldToUpdate.Length == 0)
                    return;

                // The column name comes only from the fixed strings above, so it is placed
                // directly in the text, while the value goes through a parameter. The statement
                // has no WHERE clause, so it sets the column in every row of tblLastIDs.
                String cmdText = String.Format("update tblLastIDs set {0} = @number", fieldToUpdate);

                // The command joins the caller's transaction, so the counter update commits or
                // rolls back together with it.
                SqlCommand cmdSave = new SqlCommand(cmdText, connection, transaction);
                cmdSave.Parameters.AddWithValue("@number", numberUsed);

                cmdSave.ExecuteNonQuery();












            }
            catch (Exception ex)
            {

                throw ex;
            }
            finally
            {
                // Errors from closing are swallowed, so they do not replace an exception already
                // leaving the try block.
                try
                {
                    if (close && connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
                catch { }
            }


        }


        #endregion

    }
}

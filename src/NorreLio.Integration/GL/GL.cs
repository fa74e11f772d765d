/*
 * Plain data holders for tax and profit-center definitions, plus static loaders that fill them
 * from SQL Server tables on a connection and optional transaction supplied by the caller. Each
 * loader opens the connection only when it is not already open, and in its finally block closes it
 * only if it opened it. Each loader sets Exists from whether the query returned rows.
 * ProfitCenterTemplates.GetDetails reads a template header, then calls
 * ProfitCenters.GetDetailsByID for each template line on the same connection and attaches that
 * line's percentage to the returned center. Columns are read by position from select *, so a
 * change in a table's column order changes what lands in each property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace NorreLio.Integration.GL
{
    /// <summary>
    /// Define the basics of a templates
    /// </summary>
    internal class TaxDef
    {
        /// <summary>
        /// TaxDef is a bare property bag with no behaviour: the module and both accounts are plain
        /// integers, and nothing here checks that they refer to existing accounts.
        /// </summary>
        private Int32 taxModule;
        private string taxName;
        private Int32 purchAcct;
        private Int32 salesAcct;

        /// <summary>
        /// Module for template e.g. AR, AP, CB etc.
        /// </summary>
        public Int32 TaxModule
        {
            get { return taxModule; }
            set { taxModule = value; }
        }

        //Template name
        public string TaxName
        {
            get { return taxName; }
            set { taxName = value; }
        }
        //Purchaise account
        public Int32 PurchAcct
        {
            get { return purchAcct; }
            set { purchAcct = value; }
        }
        //Sales account
        public Int32 SalesAcct
        {
            get { return salesAcct; }
            set { salesAcct = value; }
        }
        
        //Constructor

        public TaxDef() { }
    }

    /// <summary>
    /// Define a specific profit center
    /// </summary>
    internal class ProfitCenter : Base
    {
        /// <summary>
        /// The five level names start as empty strings rather than null. FullName relies on this
        /// because it reads Length on levels two to five, and the loaders below leave a level empty
        /// when its column is NULL.
        /// </summary>
        private string level1Name = string.Empty;
        private string level2Name = string.Empty;
        private string level3Name = string.Empty;
        private string level4Name = string.Empty;
        private string level5Name = string.Empty;
        private bool inActive;
        private Guid uiCenterID;
        /// <summary>
        /// Percentage is filled by the template loader from each template line; a center loaded on
        /// its own keeps zero here.
        /// </summary>
        private decimal percentage;
        private decimal amount;

        public string Level1Name
        {
            get { return level1Name; }
            set { level1Name = value; }
        }

        public string Level2Name
        {
            get { return level2Name; }
            set { level2Name = value; }
        }

        public string Level3Name
        {
            get { return level3Name; }
            set { level3Name = value; }
        }

        public string Level4Name
        {
            get { return level4Name; }
            set { level4Name = value; }
        }

        public string Level5Name
        {
            get { return level5Name; }
            set { level5Name = value; }
        }

        public string FullName
        {
            get
            {
                // Level one is taken as is, and each later level is appended with a backslash only
                // if it is non-empty, so gaps are skipped. Levels "Sales", "" and "East" give
                // "Sales\East", and a center with only level one set gives just "Sales".
                string name = level1Name;
                if (level2Name.Length > 0) { name += @"\" + level2Name; }
                if (level3Name.Length > 0) { name += @"\" + level3Name; }
                if (level4Name.Length > 0) { name += @"\" + level4Name; }
                if (level5Name.Length > 0) { name += @"\" + level5Name; }

                return name;
            }
        }

        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        public Guid UICenterID
        {
            get { return uiCenterID; }
            set { uiCenterID = value; }
        }

        public decimal Percentage
        {
            get { return percentage; }
            set { percentage = value; }
        }

        public decimal Amount
        {
            get { return amount; }
            set { amount = value; }
        }

    }

    /// <summary>
    /// Static lookups that each return a ProfitCenter. A missing row yields an object with Exists
    /// false and default fields rather than null, and a failing query passes its exception on to
    /// the caller.
    /// </summary>
    internal class ProfitCenters
    {
        /// <summary>
        /// Finds the center whose level columns, concatenated in order with NULL or empty levels
        /// skipped, equal name. The connection and transaction are taken by ref but are not
        /// reassigned here.
        /// </summary>
        public static ProfitCenter GetDetails(string name, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            ProfitCenter profitCenter = new ProfitCenter();

            // wasClosed records whether this call owns the open connection. It stays true if the
            // connection was in any state other than Open, so the finally block closes only a
            // connection opened here and leaves a caller's open connection, and its transaction,
            // alone.
            bool wasClosed = true;

            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    wasClosed = false;
                }

                System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand("select * from tblCenters where strLvl1 + iif(len(isnull(strLvl2, '')) = 0, '', '' + strLvl2) + iif(len(isnull(strLvl3, '')) = 0, '', '' + strLvl3) + iif(len(isnull(strLvl4, '')) = 0, '', '' + strLvl4) + iif(len(isnull(strLvl5, '')) = 0, '', '' + strLvl5) = @strLvl", connection);
                command.Parameters.AddWithValue("@strLvl", name);
                // A transaction is attached only when one is supplied, so the command runs inside
                // the caller's transaction when one is in progress.
                if (transaction != null) { command.Transaction = transaction; }
                using (System.Data.SqlClient.SqlDataReader reader = command.ExecuteReader())
                {
                    profitCenter.Exists = reader.HasRows;
                    if (reader.HasRows)
                    {
                        // Only the first row is read; if several centers match the same joined
                        // name, the rest are ignored.
                        reader.Read();

                        profitCenter.Level1Name = System.Convert.ToString(reader[0]);
                        if (!reader.IsDBNull(1)) { profitCenter.Level2Name = System.Convert.ToString(reader[1]); }
                        if (!reader.IsDBNull(2)) { profitCenter.Level3Name = System.Convert.ToString(reader[2]); }
                        if (!reader.IsDBNull(3)) { profitCenter.Level4Name = System.Convert.ToString(reader[3]); }
                        if (!reader.IsDBNull(4)) { profitCenter.Level5Name = System.Convert.ToString(reader[4]); }

                        // Columns 34 and 35 are read by position for the inactive flag and the
                        // center GUID. Guid.Parse throws a FormatException if the text is not a
                        // GUID, and that exception leaves the method through the catch.
                        profitCenter.InActive = System.Convert.ToBoolean(reader[34]);
                        profitCenter.UICenterID = Guid.Parse(System.Convert.ToString(reader[35]));

                        reader.Close();
                    }
                }
            }
            catch (System.Exception ex)
            {
                profitCenter = null; throw ex;
            }
            finally
            {
                // This runs on success and on failure alike, including when Open itself threw, so
                // a connection opened by this call is not left open.
                if (wasClosed && connection.State != System.Data.ConnectionState.Closed) { connection.Close(); }
            }

            return profitCenter;
        }

        /// <summary>
        /// Same read as GetDetails, but selected by uidCenterID. The id is sent as a string
        /// parameter, and an id that matches nothing returns a center with Exists false.
        /// </summary>
        public static ProfitCenter GetDetailsByID(string id, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            ProfitCenter profitCenter = new ProfitCenter();

            bool wasClosed = true;

            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    wasClosed = false;
                }

                System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand("select * from tblCenters where uidCenterID = @uidCenterID", connection);
                command.Parameters.AddWithValue("@uidCenterID", id);
                if (transaction != null) { command.Transaction = transaction; }
                using (System.Data.SqlClient.SqlDataReader reader = command.ExecuteReader())
                {
                    profitCenter.Exists = reader.HasRows;
                    if (reader.HasRows)
                    {
                        reader.Read();

                        profitCenter.Level1Name = System.Convert.ToString(reader[0]);
                        if (!reader.IsDBNull(1)) { profitCenter.Level2Name = System.Convert.ToString(reader[1]); }
                        if (!reader.IsDBNull(2)) { profitCenter.Level3Name = System.Convert.ToString(reader[2]); }
                        if (!reader.IsDBNull(3)) { profitCenter.Level4Name = System.Convert.ToString(reader[3]); }
                        if (!reader.IsDBNull(4)) { profitCenter.Level5Name = System.Convert.ToString(reader[4]); }

                        profitCenter.InActive = System.Convert.ToBoolean(reader[34]);
                        profitCenter.UICenterID = Guid.Parse(System.Convert.ToString(reader[35]));

                        reader.Close();
                    }
                }
            }
            catch (System.Exception ex)
            {
                profitCenter = null; throw ex;
            }
            finally
            {
                if (wasClosed && connection.State != System.Data.ConnectionState.Closed) { connection.Close(); }
            }

            return profitCenter;
        }
    }

    /// <summary>
    /// Template header plus its list of centers. The list starts empty and non-null, and
    /// ProfitCenterTemplates.GetDetails adds one entry to it for each template line.
    /// </summary>
    internal class ProfitCenterTemplate : Base
    {
        private string name = string.Empty;
        private string description = string.Empty;
        private bool inActive;
        private System.Collections.Generic.List<ProfitCenter> profitCenters = new List<ProfitCenter>();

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

        public bool InActive
        {
            get { return inActive; }
            set { inActive = value; }
        }

        public List<ProfitCenter> ProfitCenters
        {
            get { return profitCenters; }
            set { profitCenters = value; }
        }

        public ProfitCenterTemplate() { }
        public ProfitCenterTemplate(string name)
        {
            Name = name;
        }
    }

    internal class ProfitCenterTemplates
    {
        /// <summary>
        /// Reads the header row from tblCentersT by template name, taking the name, description and
        /// inactive flag from the first three columns. The lines are loaded only when that row
        /// exists, so an unknown name returns a template with Exists false and an empty center
        /// list.
        /// </summary>
        public static ProfitCenterTemplate GetDetails(string name, ref System.Data.SqlClient.SqlConnection connection, ref System.Data.SqlClient.SqlTransaction transaction)
        {
            ProfitCenterTemplate template = new ProfitCenterTemplate();

            bool wasClosed = true;

            try
            {
                if (connection.State != System.Data.ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    wasClosed = false;
                }

                System.Data.SqlClient.SqlCommand command = new System.Data.SqlClient.SqlCommand("select * from tblCentersT where strTemplate = @strTemplate", connection);
                command.Parameters.AddWithValue("@strTemplate", name);
                if (transaction != null) { command.Transaction = transaction; }
                using (System.Data.SqlClient.SqlDataReader reader = command.ExecuteReader())
                {
                    template.Exists = reader.HasRows;
                    if (reader.HasRows)
                    {
                        reader.Read();

                        template.Name = System.Convert.ToString(reader[0]);
                        template.Description = System.Convert.ToString(reader[1]);

                        template.InActive = System.Convert.ToBoolean(reader[2]);

                        reader.Close();
                    }
                }

                //Get the lines if the template exists
                if (template.Exists)
                {
                    command = new System.Data.SqlClient.SqlCommand("select * from tblCentersTDT where strTemplate = @strTemplate", connection);
                    command.Parameters.AddWithValue("@strTemplate", name);
                    if (transaction != null) { command.Transaction = transaction; }

                    // The lines are buffered into a DataTable and the adapter is disposed before
                    // the loop. As a result, no reader from this query is still open when each
                    // line calls GetDetailsByID on the same connection.
                    DataTable table = new DataTable("TemplateCenters");
                    System.Data.SqlClient.SqlDataAdapter data = new System.Data.SqlClient.SqlDataAdapter(command);
                    data.Fill(table);
                    data.Dispose();

                    ProfitCenter center = null;
                    foreach (DataRow row in table.Rows)
                    {
                        center = new ProfitCenter();

                        // Column 1 of each line is the center id and column 2 its percentage. The
                        // connection is already open at this point, so GetDetailsByID sees the
                        // Open state, does not close it, and the loop can keep using it. A line
                        // whose id matches nothing still adds a center with Exists false and the
                        // line's percentage. For example, two lines at 60 and 40 give two centers
                        // with Percentage 60 and 40, in the order the query returns them.
                        center = ProfitCenters.GetDetailsByID(System.Convert.ToString(row[1]), ref connection, ref transaction);

                        center.Percentage = System.Convert.ToDecimal(row[2]);

                        template.ProfitCenters.Add(center);
                    }
                }
            }
            catch (System.Exception ex)
            {
                template = null; throw ex;
            }
            finally
            {
                if (wasClosed && connection.State != System.Data.ConnectionState.Closed) { connection.Close(); }
            }

            return template;
        }
    }
}

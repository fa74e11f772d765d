/*
 * Loads and saves rows of the tblCustomerCat table as Category objects through ADO.NET. Each
 * reading method opens the connection it is given only if it is not already open, and closes it in
 * a finally block only in that case. A caller can therefore pass an open connection, with or
 * without a transaction, and keep it open across several calls. GetAllItems lists the codes first
 * and then calls GetDetails for each one, and CheckIfCategoryExists falls back to
 * GetFirstActiveCategory. Save never opens the connection, so it needs one that is already open.
 */
using System;
using System.Collections.Generic;

using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Holds only static methods; every one takes the connection and transaction from the caller.
    /// </summary>
    class Categories
    {
        #region Methods

        /// <summary>
        /// Returns the named category, or the first active category when the name is empty or no
        /// row matches. For an unknown "XYZ", GetDetails returns Exists false and the fallback
        /// runs, so the returned Name can differ from the requested one. If no active row exists
        /// either, the result has Exists false and an empty Name.
        /// </summary>
        public static Category CheckIfCategoryExists(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category(name);
            try
            {
                // A null name throws here, and the exception goes on to the caller.
                if (name.Length == 0)
                {
                    return Categories.GetFirstActiveCategory(ref connection, ref transaction);
                }
                category = Categories.GetDetails(name, ref connection, ref transaction);
                if (!category.Exists)
                {
                    category = Categories.GetFirstActiveCategory(ref connection, ref transaction);
                }
                return category;
            }
            catch (Exception ex)
            {
                category = new Category(name);
                throw ex;
            }
        }

        /// <summary>
        /// The query has no ORDER BY, so SQL Server picks which active row comes back. On an empty
        /// result, Exists is false and every other field keeps its default.
        /// </summary>
        public static Category GetFirstActiveCategory(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category();
            // Records whether this call opened the connection, so the finally block closes only
            // what it opened.
            bool closeOnExit = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    closeOnExit = false;
                SqlCommand cmd = new SqlCommand("select top 1 * from tblCustomerCat where bitInactive = 0", connection);
                if (transaction != null) cmd.Transaction = transaction;
                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    category.Exists = reader.HasRows;
                    if (category.Exists)
                    {
                        reader.Read();
                        // Columns are read by position from select *, so this depends on the
                        // table's column order: name, description, then the inactive flag.
                        category.Name = Convert.ToString(reader[0]);
                        category.Description = Convert.ToString(reader[1]);
                        category.InActive = Convert.ToBoolean(reader[2]);
                        reader.Close();
                    }
                }
                return category;
            }
            catch (Exception ex)
            {
                category = new Category();
                throw ex;
            }
            finally
            {
                // A connection the caller opened stays open, along with any transaction on it.
                if ((closeOnExit) &&
                    (connection.State != ConnectionState.Closed))
                    connection.Close();
            }
        }

        /// <summary>
        /// Returns one Category per row. An empty table gives an empty list, and N rows cost 1 + N
        /// queries.
        /// </summary>
        public static List<Category> GetAllItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Category> items = new List<Category>();
            bool closeOnExit = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    closeOnExit = false;
                SqlCommand cmd = new SqlCommand("select strCustCategory from tblCustomerCat", connection);
                if (transaction != null) cmd.Transaction = transaction;

                // The codes are buffered and the reader is closed before any GetDetails call.
                // Unless MARS is enabled, a SqlConnection allows only one open data reader at a
                // time.
                List<string> categoryCodes = new List<string>();
                using (SqlDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        categoryCodes.Add(Convert.ToString(reader[0]));
                    }
                    reader.Close();
                }

                Category category = null;
                foreach (string code in categoryCodes)
                {
                    // By now the connection is open, so GetDetails leaves it open and this
                    // method's finally block closes it.
                    category = Categories.GetDetails(code, ref connection, ref transaction);
                    items.Add(category);
                }

                return items;
            }
            catch (Exception ex)
            {
                items = new List<Category>();
                throw ex;
            }
            finally
            {
                if ((closeOnExit) &&
                    (connection.State != ConnectionState.Closed))
                    connection.Close();
            }
        }

        /// <summary>
        /// Name is set from the argument and column 0 is never read, so a missing row still returns
        /// the requested name with Exists false.
        /// </summary>
        public static Category GetDetails(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category(name);
            bool closeOnExit = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                    connection.Open();
                else
                    closeOnExit = false;
                SqlCommand cmdStore = new SqlCommand("select * from tblCustomerCat where strCustCategory = @strCustCategory", connection);
                // The name is passed as a parameter and is not spliced into the SQL text.
                cmdStore.Parameters.AddWithValue("@strCustCategory", name);
                if (transaction != null) cmdStore.Transaction = transaction;

                using (SqlDataReader reader = cmdStore.ExecuteReader())
                {
                    category.Exists = reader.HasRows;
                    if (category.Exists)
                    {
                        reader.Read();
                        category.Description = Convert.ToString(reader[1]);
                        category.InActive = Convert.ToBoolean(reader[2]);
                        // Columns 3 to 9 are read only under Release.Update_2. Under any other
                        // release those properties keep their defaults of false, 0 and empty.
                        if (Common.Release == Release.Update_2)
                        {
                            category.IsHP = Convert.ToBoolean(reader[3]);
                            category.ISDefDep = Convert.ToDecimal(reader[4]);
                            category.ISDefIns = Convert.ToDecimal(reader[5]);
                            category.ISDefFinChrge = Convert.ToDecimal(reader[6]);
                            category.InstallSaleFC = Convert.ToString(reader[7]);
                            category.InstallSaleTaxCode = Convert.ToString(reader[8]);
                            // A NULL in column 9 leaves ArrPenalty at 0.
                            if (!reader.IsDBNull(9))
                            {
                                category.ArrPenalty = Convert.ToDecimal(reader[9]);
                            }
                        }

                        reader.Close();
                    }
                }

                return category;
            }
            catch (Exception ex)
            {
                category = new Category(name);
                throw ex;
            }
            finally
            {
                if ((closeOnExit) &&
                    (connection.State != ConnectionState.Closed))
                    connection.Close();
            }
        }

        #endregion Methods

        #region Functions

        /// <summary>
        /// Add inserts a row and Update rewrites the description and inactive flag of the row with
        /// the same strCustCategory. Returns true when at least one row is affected. newCategory is
        /// the same object as category, with Exists set to that result. An update of a missing name
        /// affects 0 rows, so it returns false and sets Exists to false.
        /// </summary>
        public static bool Save(Action action, Category category, ref SqlConnection connection, ref SqlTransaction transaction, out Category newCategory)
        {
            bool retVal = false;
            try
            {
                SqlCommand cmd = new SqlCommand();
                cmd.Connection = connection;
                cmd.Transaction = transaction;
                if (action == Action.Add)
                {
                    // The insert names its three columns, so any other columns take their
                    // defaults. The release-specific columns read in GetDetails are not
                    // written.
                    cmd.CommandText = "insert into tblCustomerCat (strCustCategory, strDesc, bitInactive) values (@strCustCategory, @strDesc, @bitInactive)";
                }
                else if (action == Action.Update)
                {
                    cmd.CommandText = "update tblCustomerCat set strDesc = @strDesc, bitInactive = @bitInactive where strCustCategory = @strCustCategory";
                }
                cmd.Parameters.AddWithValue("@strCustCategory", category.Name);
                cmd.Parameters.AddWithValue("@strDesc", category.Description);
                cmd.Parameters.AddWithValue("@bitInactive", category.InActive);

                // For example, an update that matches one row gives 1 > 0, so Exists and the
                // return value are both true.
                bool ok = cmd.ExecuteNonQuery() > 0;
                category.Exists = ok;
                retVal = ok;
            }
            catch (Exception ex)
            {
                newCategory = category;
                retVal = false;
                throw ex;
            }

            newCategory = category;
            return retVal;
        }

        #endregion Functions
    }
}

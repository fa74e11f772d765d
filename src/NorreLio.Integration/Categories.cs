/*
 * Reads and writes rows of tblInvCat and maps each row to a Category. Every method uses the
 * caller's connection and optional transaction. The methods that manage the connection open it
 * when it is closed and close it again only if they opened it, so these calls can run inside a
 * caller's open connection or transaction. Columns are read by position, and the three margin
 * columns are read and written only when Common.Release equals Release.Update_2. The list methods
 * first collect names, close the reader and then call GetDetails for each name. Exceptions are
 * rethrown after the local result is reset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;

namespace NorreLio.Integration
{
    internal class Categories
    {
        /// <summary>
        /// Looks up one category by exact name. When no row matches, the result carries the
        /// requested name, has Exists false and keeps its default fields.
        /// </summary>
        public static Category GetDetails(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category cat = new Category(name);
            // Stays true only if this call opens the connection; an already-open connection is
            // left open for the caller by the finally block.
            bool close = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open(); else close = false;
                SqlCommand cmd = new SqlCommand("select * from tblInvCat where strCategory = @strCategory", connection);
                cmd.Parameters.AddWithValue("@strCategory", name);
                // A command on a connection with a pending transaction must be enlisted in it, so
                // the transaction is attached whenever one is given.
                if (transaction != null) cmd.Transaction = transaction;
                using (SqlDataReader sdr = cmd.ExecuteReader())
                {
                    // HasRows is checked before Read; if several rows matched, only the first is
                    // used.
                    cat.Exists = sdr.HasRows;
                    if (cat.Exists)
                    {
                        sdr.Read();
                        // Positions are 1 for the description and 2 for the inactive flag, and
                        // under Update_2 also 3 for the margin percent, 4 for its use flag and 5
                        // for the action code. A different column order in tblInvCat would put
                        // values into the wrong fields.
                        cat.Description = Convert.ToString(sdr[1]);
                        cat.InActive = Convert.ToBoolean(sdr[2]);
                        if (Common.Release == Release.Update_2)
                        {
                            cat.MinimumMarginPerc = Convert.ToDecimal(sdr[3]);
                            cat.UseMinimumMarginPerc = Convert.ToBoolean(sdr[4]);
                            cat.MinimumMarginAction = (NorreLio.Classes.mEnums.PL_InvAlertOnMinMarginPerc)Convert.ToInt32(sdr[5]);
                        }
                        sdr.Close();
                    }
                }
            }
            catch (Exception e)
            {
                cat = new Category(name);
                throw e;
            }
            finally
            {
                // Closes only a connection that this call opened.
                if (close && connection.State != ConnectionState.Closed) connection.Close();
            }
            return cat;
        }
        /// <summary>
        /// Falls back to the first active category when the name is empty or not found. For
        /// example, a missing "Tools" returns the first active category instead. If no category is
        /// active, the result is a blank Category with Exists false. The name must not be null,
        /// since its Length is read first.
        /// </summary>
        public static Category CheckIfCategoryExists(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category cat = new Category(name);
            try
            {
                if (name.Length == 0) return GetFirstActiveCategory(ref connection, ref transaction);
                cat = GetDetails(name, ref connection, ref transaction);
                if (cat.Exists == false)
                {
                    cat = GetFirstActiveCategory(ref connection, ref transaction);
                }
            }
            catch (Exception e)
            {
                cat = new Category(name);
                throw e;
            }
            return cat;
        }

        /// <summary>
        /// Takes the first row the server returns with bitInactive = 0; without ORDER BY, which
        /// active category comes first is up to the server. When none is active, ExecuteScalar
        /// returns null and an empty Category is returned.
        /// </summary>
        public static Category GetFirstActiveCategory(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category cat = new Category();
            bool close = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open(); else close = false;
                SqlCommand cmd = new SqlCommand("select top 1 strCategory from tblInvCat where bitInactive = 0", connection);
                if (transaction != null) cmd.Transaction = transaction;
                object name = cmd.ExecuteScalar();
                // The connection is already open here, so GetDetails leaves it open and this
                // method's finally block closes it.
                if (name != null) cat = GetDetails(name.ToString(), ref connection, ref transaction);
            }
            catch (Exception e)
            {
                cat = new Category();
                throw e;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed) connection.Close();
            }
            return cat;
        }

        /// <summary>
        /// Loads every category, active or inactive, which costs one extra query per category.
        /// </summary>
        public static List<Category> GetAllItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Category> cats = new List<Category>();
            bool close = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open(); else close = false;
                SqlCommand cmd = new SqlCommand("select strCategory from tblInvCat", connection);
                if (transaction != null) cmd.Transaction = transaction;
                // Names are buffered and the reader is closed before GetDetails runs, because,
                // without multiple active result sets, a connection can't run another command
                // while a reader is open on it.
                List<string> nm = new List<string>();
                using (SqlDataReader sdr = cmd.ExecuteReader())
                {
                    while (sdr.Read())
                    {
                        nm.Add(Convert.ToString(sdr[0]));
                    }
                    sdr.Close();
                }
                Category cat = null;
                foreach (var name in nm)
                {
                    // The connection is open at this point, so GetDetails won't close it between
                    // iterations.
                    cat = Categories.GetDetails(name, ref connection, ref transaction);
                    cats.Add(cat);
                }
            }
            catch (Exception e)
            {
                cats = new List<Category>();
                throw e;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed) connection.Close();
            }
            return cats;
        }

        /// <summary>
        /// Returns only categories used by at least one tblInv row with bitWebstoreItem = 1. IN
        /// yields each category once, however many items share it.
        /// </summary>
        public static List<Category> GetWebstoreItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Category> cats = new List<Category>();
            bool close = true;
            try
            {
                // Same open-and-close rule as GetDetails.
                if (connection.State != ConnectionState.Open) connection.Open(); else close = false;

                SqlCommand cmd = new SqlCommand("select strCategory from tblInvCat where strCategory in (select strCategory from tblInv where bitWebstoreItem = 1)", connection);
                if (transaction != null) cmd.Transaction = transaction;
                List<string> nm = new List<string>();
                using (SqlDataReader sdr = cmd.ExecuteReader())
                {
                    while (sdr.Read())
                    {
                        nm.Add(Convert.ToString(sdr[0]));
                    }
                    sdr.Close();
                }
                Category cat = null;
                foreach (var name in nm)
                {
                    cat = Categories.GetDetails(name, ref connection, ref transaction);
                    cats.Add(cat);
                }
            }
            catch (Exception e)
            {
                cats = new List<Category>();
                throw e;
            }
            finally
            {
                if (close && connection.State != ConnectionState.Closed) connection.Close();
            }
            return cats;
        }

        /// <summary>
        /// Inserts or updates one row on the caller's connection and transaction without opening
        /// it, so the connection must already be open. Returns true when at least one row was
        /// affected and sets category.Exists to match. newCategory is the same object that was
        /// passed in.
        /// </summary>
        public static bool Save(Action action, Category category, ref SqlConnection connection, ref SqlTransaction transaction, out Category newCategory)
        {
            bool errorStatus = false;
            try
            {
                SqlCommand cmd = new SqlCommand();
                cmd.Connection = connection;
                cmd.Transaction = transaction;
                // The insert supplies values by position, so under Update_2 the table must have
                // these six columns in this order. The update sets only the description and the
                // inactive flag and leaves the margin columns as stored, even though their
                // parameters are added. Any other action leaves the command text empty, which
                // makes ExecuteNonQuery throw.
                if (action == Action.Insert)
                    cmd.CommandText = Common.Release == Release.Update_2
                        ? "insert into tblInvCat values (@strCategory, @strDesc, @bitInactive, @decMinMarginPerc, @bitUseMinMarginPerc, @intMinMarginAction)"
                        : "insert into tblInvCat values (@strCategory, @strDesc, @bitInactive)";
                else if (action == Action.Update)
                    cmd.CommandText = "update tblInvCat set strDesc = @strDesc, bitInactive = @bitInactive where strCategory = @strCategory";

                cmd.Parameters.AddWithValue("@strCategory", category.Name);
                cmd.Parameters.AddWithValue("@strDesc", category.Description);
                cmd.Parameters.AddWithValue("@bitInactive", category.InActive);
                if (Common.Release == Release.Update_2)
                {
                    cmd.Parameters.AddWithValue("@decMinMarginPerc", category.MinimumMarginPerc);
                    cmd.Parameters.AddWithValue("@bitUseMinMarginPerc", category.UseMinimumMarginPerc);
                    cmd.Parameters.AddWithValue("@intMinMarginAction", (int)category.MinimumMarginAction);
                }

                // An update naming a category that doesn't exist affects zero rows, so it returns
                // false and sets Exists to false instead of throwing.
                bool status = cmd.ExecuteNonQuery() > 0;
                category.Exists = status;
                errorStatus = status;
            }
            catch (Exception e)
            {
                newCategory = category;
                errorStatus = false;
                throw e;
            }

            newCategory = category;

            return errorStatus;
        }

        /// <summary>
        ///  Returns the category object
        /// </summary>
        public static Category GetDetailsForParts(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Performs the same lookup as GetDetails but never opens or closes the connection, so
            // the caller must pass it open. The three-argument SqlCommand constructor enlists the
            // transaction, which may be null.
            Category cat = new Category(name);
            try
            {
                SqlCommand cmd = new SqlCommand("select * from tblInvCat where strCategory = @strCategory", connection, transaction);
                cmd.Parameters.AddWithValue("@strCategory", name);
                using (SqlDataReader sdr = cmd.ExecuteReader())
                {
                    cat.Exists = sdr.HasRows;
                    if (cat.Exists)
                    {
                        sdr.Read();
                        cat.Description = Convert.ToString(sdr[1]);
                        cat.InActive = Convert.ToBoolean(sdr[2]);
                        if (Common.Release == Release.Update_2)
                        {
                            cat.MinimumMarginPerc = Convert.ToDecimal(sdr[3]);
                            cat.UseMinimumMarginPerc = Convert.ToBoolean(sdr[4]);
                            cat.MinimumMarginAction = (NorreLio.Classes.mEnums.PL_InvAlertOnMinMarginPerc)Convert.ToInt32(sdr[5]);
                        }
                        sdr.Close();
                    }
                }
            }
            catch (Exception e)
            {
                cat = new Category(name);
                throw e;
            }
            return cat;
        }
    }
}

/*
 * Looks up, lists and writes vendor category rows in tblVendorCat, and defines the Category object
 * they load into. The read methods open the connection only if it is not already open, and close
 * it afterwards only in that case. A caller holding an open connection or a transaction therefore
 * keeps it open across several calls. GetAllItems and CheckIfCategoryExists build on GetDetails,
 * and CheckIfCategoryExists falls back to GetFirstActiveCategory. Save never opens the connection,
 * so it needs one that is already open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;

namespace NorreLio.Integration.AP
{
    class Categories
    {
        /// <summary>
        /// Resolves a name to a category, substituting the first active category when the name is
        /// empty or has no row. For example, an unknown name "X" yields whatever
        /// GetFirstActiveCategory returns, with that row's Name in place of "X". name must not be
        /// null, since its Length is read first.
        /// </summary>
        public static Category CheckIfCategoryExists(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category(name);
            try
            {
                if (name.Length == 0)
                {
                    return GetFirstActiveCategory(ref connection, ref transaction);
                }

                // GetDetails sets Exists from whether its query returned a row, and keeps the
                // passed name rather than reading it back.
                category = GetDetails(name, ref connection, ref transaction);
                if (category.Exists == false)
                {
                    category = GetFirstActiveCategory(ref connection, ref transaction);
                }
            }
            catch (Exception ex)
            {
                category = new Category(name);
                throw ex;
            }
            return category;
        }

        /// <summary>
        /// Returns one category with bitInactive = 0. With no ORDER BY, the server decides which
        /// active row comes back; if there is none, Exists is false and Name and Description stay
        /// empty.
        /// </summary>
        public static Category GetFirstActiveCategory(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category();
            // doClose stays true only when this method opened the connection, so the finally block
            // leaves a caller's open connection, such as one carrying a transaction, untouched.
            bool doClose = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    doClose = false;
                }

                SqlCommand command = new SqlCommand("select top 1 * from tblVendorCat where bitInactive = 0", connection);
                // A command on a connection with a pending transaction must be enlisted in it, so
                // the transaction is attached whenever one is passed.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    category.Exists = reader.HasRows;
                    if (category.Exists)
                    {
                        reader.Read();
                        // Columns are read by position from select *, so this assumes the order
                        // name, description, inactive flag; the insert in Save relies on the same
                        // order.
                        category.Name = Convert.ToString(reader[0]);
                        category.Description = Convert.ToString(reader[1]);
                        category.InActive = Convert.ToBoolean(reader[2]);
                        reader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                category = new Category();
                throw ex;
            }
            finally
            {
                if (doClose && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            return category;
        }

        /// <summary>
        /// n categories cost one name query plus n GetDetails queries.
        /// </summary>
        public static List<Category> GetAllItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Category> categories = new List<Category>();
            bool doClose = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    doClose = false;
                }

                SqlCommand command = new SqlCommand("select strVendCategory from tblVendorCat", connection);
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                // Names are collected and the reader closed before any GetDetails call, because
                // the connection serves one open reader at a time. GetDetails then finds the
                // connection open and leaves closing it to this method.
                List<string> names = new List<string>();
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        names.Add(Convert.ToString(reader[0]));
                    }
                    reader.Close();
                }

                Category category = null;
                foreach (string name in names)
                {
                    category = GetDetails(name, ref connection, ref transaction);
                    categories.Add(category);
                }

            }
            catch (Exception ex)
            {
                categories = new List<Category>();
                throw ex;
            }
            finally
            {
                if (doClose && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            return categories;
        }

        /// <summary>
        /// Description and InActive come from columns 1 and 2, while Name stays as passed. A
        /// missing row gives Exists false, an empty Description and InActive false.
        /// </summary>
        public static Category GetDetails(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Category category = new Category(name);
            bool doClose = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    doClose = false;
                }

                SqlCommand command = new SqlCommand("select * from tblVendorCat where strVendCategory = @strVendCategory", connection);
                command.Parameters.AddWithValue("@strVendCategory", name);
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    category.Exists = reader.HasRows;
                    if (category.Exists)
                    {
                        reader.Read();
                        category.Description = Convert.ToString(reader[1]);
                        category.InActive = Convert.ToBoolean(reader[2]);
                        reader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                category = new Category(name);
                throw ex;
            }
            finally
            {
                if (doClose && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
            return category;
        }

        /// <summary>
        /// Returns true when at least one row was affected; an update for a name with no row
        /// affects 0 rows and returns false with Exists false. newCategory refers to the same
        /// object that was passed in.
        /// </summary>
        public static bool Save(Action action, Category category, ref SqlConnection connection, ref SqlTransaction transaction, out Category newCategory)
        {
            bool success = false;
            try
            {
                SqlCommand command = new SqlCommand();
                command.Connection = connection;
                command.Transaction = transaction;

                if (action == Action.Add)
                {
                    // No column list is given, so the three values map to the table's columns in
                    // order.
                    command.CommandText = "insert into tblVendorCat values (@strVendCategory, @strDesc, @bitInactive)";
                }
                else if (action == Action.Update)
                {
                    command.CommandText = "update tblVendorCat set strDesc = @strDesc, bitInactive = @bitInactive where strVendCategory = @strVendCategory";
                }

                command.Parameters.AddWithValue("@strVendCategory", category.Name);
                command.Parameters.AddWithValue("@strDesc", category.Description);
                command.Parameters.AddWithValue("@bitInactive", category.InActive);

                bool saved = command.ExecuteNonQuery() > 0;
                category.Exists = saved;
                success = saved;
            }
            catch (Exception ex)
            {
                newCategory = category;
                success = false;
                throw ex;
            }

            newCategory = category;
            return success;
        }
    }

    /// <summary>
    /// Exists is inherited from Base and set by the loaders and by Save; Name, Description and
    /// InActive start as empty strings and false.
    /// </summary>
    class Category : Base
    {
        string name = string.Empty;
        string description = string.Empty;
        bool inActive = false;

        #region Properties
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
        #endregion

        #region Constructors
        public Category()
        {
        }

        public Category(string categoryName)
        {
            name = categoryName;
        }
        #endregion
    }
}

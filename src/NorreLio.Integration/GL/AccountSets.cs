/*
 * Resolves which account set name an item should use, matching on whether the item is a service.
 * CheckIfAccountSetExists returns the name when a set by that name exists for that kind of item.
 * Otherwise it falls back to GetFirstActiveAccountSet, which returns an active set of the same
 * kind, or an empty string if there is none. Both methods open the shared connection only if it is
 * closed, close it only when they opened it, and join the caller's transaction when one is given.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration.GL
{
    internal class AccountSets
    {
        public static string CheckIfAccountSetExists(string name, ItemTypes itemType, ref SqlConnection connection,
            ref SqlTransaction transaction)
        {
            var str = string.Empty;
            var openConn = true;
            try
            {
                // An empty name goes straight to the fallback, which manages the connection
                // itself. The finally block skips closing in this case because nothing was opened
                // here.
                if (name.Length == 0) return GetFirstActiveAccountSet(itemType, ref connection, ref transaction);
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                var cmd = new SqlCommand(
                    "select strAcctSet from tblAccountSets where strAcctSet = @strAcctSet and blnService = @blnService",
                    connection);
                cmd.Parameters.AddWithValue("@strAcctSet", name);
                cmd.Parameters.AddWithValue("@blnService", itemType == ItemTypes.SERVICE);
                if (transaction != null) cmd.Transaction = transaction;
                var obj = cmd.ExecuteScalar();
                // When the name matches no set of this kind, the connection is still open at this
                // point. The fallback sees it open and leaves it open, and this method's finally
                // block then closes it.
                if (obj != null) str = Convert.ToString(obj);
                else str = GetFirstActiveAccountSet(itemType, ref connection, ref transaction);
            }
            catch (Exception ex)
            {
                str = string.Empty;
                throw ex;
            }
            finally
            {
                if (name.Length > 0)
                {
                    if (openConn && connection.State != ConnectionState.Closed) connection.Close();
                }
            }
            return str;
        }

        public static string GetFirstActiveAccountSet(ItemTypes itemType, ref SqlConnection connection,
            ref SqlTransaction transaction)
        {
            var str = string.Empty;
            var openConn = true;
            try
            {
                if (connection.State != ConnectionState.Open) connection.Open();
                else openConn = false;
                // There is no ORDER BY, so when several active sets share the flag, SQL Server may
                // return any one of them.
                var cmd = new SqlCommand(
                    "select top 1 strAcctSet from tblAccountSets where blnInactive = 0 and blnService = @blnService",
                    connection);
                cmd.Parameters.AddWithValue("@blnService", itemType == ItemTypes.SERVICE);
                if (transaction != null) cmd.Transaction = transaction;
                var obj = cmd.ExecuteScalar();
                // A null scalar means there is no active set of this kind, and the result stays an
                // empty string.
                if (obj != null) str = Convert.ToString(obj);
            }
            catch (Exception ex)
            {
                str = string.Empty;
                throw ex;
            }
            finally
            {
                if (openConn && connection.State != ConnectionState.Closed) connection.Close();
            }
            return str;
        }
    }
}

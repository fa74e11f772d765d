/*
 * Builds a list of inventory items for a set of categories. For each category it reads the
 * matching part numbers from tblInv, then loads each part through GetDetailsExt on the same
 * connection and transaction. The webstore variant differs only by also requiring bitWebstoreItem
 * = 1. The caller's connection is opened here if it is not open, and closed afterwards only in
 * that case.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace NorreLio.Integration {
    partial class InventoryItems {

        public static List<InventoryItem> GetItemsByCategories(List<Category> categories, ref SqlConnection connection, ref SqlTransaction transaction) {
            List<InventoryItem> items = new List<InventoryItem>();

            // After the check below, wasOpen is true only when this method opened the connection,
            // so the finally block leaves a connection the caller already had open untouched.
            bool wasOpen = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    wasOpen = true;
                    connection.Open();
                } else {
                    wasOpen = false;
                }

                foreach (Category cat in categories) {
                    // isnull turns a null category into an empty string, so a Category whose Name
                    // is empty matches rows that have no category.
                    SqlCommand cmd = new SqlCommand("select strPartNumber from tblInv where isnull(strCategory, '') = @Category", connection);
                    cmd.Parameters.AddWithValue("@Category", cat.Name);
                    // When the caller passes a transaction, every command must be enlisted in it;
                    // otherwise the command runs outside the transaction.
                    if (transaction != null)
                        cmd.Transaction = transaction;

                    List<String> parts = new List<String>();
                    // Part numbers are buffered and the reader is closed before GetDetailsExt
                    // runs, because by default a SqlConnection cannot run new commands while a
                    // reader is still open on it.
                    using (SqlDataReader sdr = cmd.ExecuteReader()) {
                        while (sdr.Read()) {
                            parts.Add(Convert.ToString(sdr[0]));
                        }
                        sdr.Close();
                    }

                    InventoryItem item = null;
                    // Each part number adds one entry, so a part returned for two categories
                    // appears twice in the result.
                    foreach (String part in parts) {
                        item = GetDetailsExt(part, ref connection, ref transaction);
                        items.Add(item);
                    }
                }
            } catch (Exception ex) {
                // Any failure is rethrown, so callers never get a partial list.
                items = new List<InventoryItem>();
                throw ex;
            } finally {
                if (wasOpen && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            return items;
        }

        /// <summary>
        /// Follows the same steps as GetItemsByCategories, but returns only rows flagged as
        /// webstore items.
        /// </summary>
        public static List<InventoryItem> GetWebstoreItemsByCategories(List<Category> categories, ref SqlConnection connection, ref SqlTransaction transaction) {
            List<InventoryItem> items = new List<InventoryItem>();

            bool wasOpen = true;
            try {
                if (connection.State != ConnectionState.Open) {
                    wasOpen = true;
                    connection.Open();
                } else {
                    wasOpen = false;
                }

                foreach (Category cat in categories) {
                    SqlCommand cmd = new SqlCommand("select strPartNumber from tblInv where isnull(strCategory, '') = @Category and bitWebstoreItem = 1", connection);
                    cmd.Parameters.AddWithValue("@Category", cat.Name);
                    if (transaction != null)
                        cmd.Transaction = transaction;

                    List<String> parts = new List<String>();
                    using (SqlDataReader sdr = cmd.ExecuteReader()) {
                        while (sdr.Read()) {
                            parts.Add(Convert.ToString(sdr[0]));
                        }
                        sdr.Close();
                    }

                    InventoryItem item = null;
                    foreach (String part in parts) {
                        item = GetDetailsExt(part, ref connection, ref transaction);
                        items.Add(item);
                    }
                }
            } catch (Exception ex) {
                items = new List<InventoryItem>();
                throw ex;
            } finally {
                if (wasOpen && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            return items;
        }

    }
}

/*
 * Reads inventory part data from tblInv and related tables over a connection and transaction owned
 * by the caller. GetDetailsforInvParts maps one tblInv row onto an InventoryItem by column
 * ordinal, picking one of several column layouts from Common.Release and Common.DatabaseVersion.
 * It then loads the category through Categories.GetDetailsForParts and the tax exemption names
 * from tblInvEx. GetDescriptionforInvParts fetches only the description with a scalar query. Every
 * command shares one connection, so each reader must be closed before the next command runs, and
 * any error is rethrown to the caller.
 */
using NorreLio.Classes;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Data.SqlTypes;
using NorreLio.Integration;
namespace NorreLio.Integration
{
    partial class InventoryItems
    {
        /// <summary>
        /// This method allows the user to get the stock item details.
        /// </summary>
        /// <param name="connection">Database connection.</param>
        public static InventoryItem GetDetailsforInvParts(string partNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // The item is built with the part number before the query, so a part with no row is
            // still returned, with Exists false and every other field left at its default.
            InventoryItem item = null;
            // Any failure from here, including a conversion error on an unexpected NULL, goes to
            // the catch and is rethrown, so the method never hands back a partly filled item.
            try
            {
                // The part number is stored exactly as passed, with no trimming or case change.
                item = new InventoryItem(partNumber);

                // Columns are read by ordinal, not by name, so every index below depends on the
                // column order of tblInv and shifts if a column is added, dropped or moved.
                string cmdStmt = @"select * from tblInv where strPartNumber = @strPartNumber";

                // Passing the transaction to the constructor enlists the command in it; a null
                // transaction runs the command without one.
                SqlCommand sqlCmdMainDetails = new SqlCommand(cmdStmt, connection, transaction);
                // The part number is bound as a parameter rather than spliced into the SQL text;
                // AddWithValue sends a string as nvarchar.
                sqlCmdMainDetails.Parameters.AddWithValue("@strPartNumber", partNumber);

                // Holds the category code until the reader is closed, because the category lookup
                // needs the connection free.
                string category = string.Empty;

                // The reader shares the caller's connection and transaction; the connection must
                // already be open, since this method never opens it.
                using (SqlDataReader reader = sqlCmdMainDetails.ExecuteReader())
                {

                    // HasRows is taken before Read, so Exists describes whether the query matched
                    // at all; only the first matching row is read.
                    item.Exists = reader.HasRows;

                    if (item.Exists == true)
                    {
                        // The return value of Read is not checked; HasRows being true means at
                        // least one row is there to read.
                        reader.Read();

                        // Ordinal 0 is never read; the item's part number comes from the argument,
                        // not from the row.
                        item.Description = Convert.ToString(reader[1]);
                        // The integer is cast to ItemTypes with no range check, so a code outside
                        // the enum's named values is kept as it is.
                        item.Type = (ItemTypes)(Convert.ToInt32(reader[2]));
                        // Category may be NULL; it then stays empty and is still passed to the
                        // category lookup after the reader closes.
                        if (!reader.IsDBNull(3))
                        {
                            category = Convert.ToString(reader[3]);
                        }

                        // In the Update_2 layout from version 1205, ordinal 4 holds the expense
                        // account, so AccountSet is skipped there and keeps its default.
                        if (!reader.IsDBNull(4) && !(Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1205))
                        {
                            item.AccountSet = Convert.ToString(reader[4]);
                        }
                        // The Compact release reads the layout with AccountSet at ordinal 4 and
                        // the expense account at 5; the nested Update_2 test inside this branch
                        // can never be true, because Release is already Compact here.
                        if (Common.Release == Release.Compact)
                        {
                            item.ExpAccount = Convert.ToString(reader[5]);
                            item.CostOnPO = Convert.ToDecimal(reader[6]);
                            item.UseLastPPOnPO = Convert.ToBoolean(reader[7]);
                            // Convert.ToInt32 rounds a fractional value to the nearest even
                            // integer, for example 2.5 becomes 2, so a non-integer reorder
                            // quantity is not kept exactly.
                            item.ReorderQuantity = Convert.ToInt32(reader[8]);
                            item.BuyUnit = Convert.ToString(reader[9]);
                            item.BuyStockUnit = Convert.ToString(reader[10]);
                            item.BuyToStock = Convert.ToDecimal(reader[11]);
                            item.AllowPriceChange = Convert.ToBoolean(reader[12]);
                            // Convert.ToDateTime, ToDecimal and ToBoolean throw on DBNull, so any
                            // of these columns being NULL aborts the whole read; only the columns
                            // guarded by IsDBNull may be NULL.
                            item.LastSaleDate = Convert.ToDateTime(reader[13]);
                            item.LastPurchasedDate = Convert.ToDateTime(reader[14]);
                            item.LastPPPerUnit = Convert.ToDecimal(reader[15]);
                            // Updated is copied from the row as stored; this method never stamps a
                            // new time.
                            item.Updated = Convert.ToDateTime(reader[16]);
                            item.UseBOM = Convert.ToBoolean(reader[17]);
                            item.BOMQuantity = Convert.ToInt32(reader[18]);
                            item.AdditionalInfo = Convert.ToString(reader[19]);
                            item.InActive = Convert.ToBoolean(reader[20]);
                            item.TotalAvailableQuantity = Convert.ToDecimal(reader[21]);
                            item.TotalAllocatedQuantity = Convert.ToDecimal(reader[22]);
                            item.TotalOnHandQuantity = Convert.ToDecimal(reader[23]);
                            item.TotalOnHandValue = Convert.ToDecimal(reader[24]);
                            item.TotalOnPurchaseOrder = Convert.ToDecimal(reader[25]);
                            item.TotalOpeningQuantity = Convert.ToDecimal(reader[26]);
                            item.TotalOpeningValue = Convert.ToDecimal(reader[27]);
                            item.ValueYearStart = Convert.ToDecimal(reader[28]);
                            item.QuantityYearStart = Convert.ToDecimal(reader[29]);
                            item.AmountSoldYTD = Convert.ToDecimal(reader[30]);
                            item.AmountSoldLY = Convert.ToDecimal(reader[31]);
                            item.QuantitySoldYTD = Convert.ToDecimal(reader[32]);
                            item.QuantitySoldLY = Convert.ToDecimal(reader[33]);
                            item.CostOfGoodsYTD = Convert.ToDecimal(reader[34]);
                            item.CostOfGoodsLY = Convert.ToDecimal(reader[35]);
                            item.TransactionCountYTD = Convert.ToInt64(reader[36]);
                            item.TransactionCountLY = Convert.ToInt64(reader[37]);
                            item.AutoBuild = Convert.ToBoolean(reader[38]);
                            // Convert.ToString turns a NULL text column into an empty string
                            // instead of throwing, so the text fields tolerate NULL while the
                            // numeric, boolean and date fields do not.
                            item.Field01 = Convert.ToString(reader[39]);
                            item.Field02 = Convert.ToString(reader[40]);
                            item.Field03 = Convert.ToString(reader[41]);
                            item.Field04 = Convert.ToString(reader[42]);
                            item.Field05 = Convert.ToString(reader[43]);
                            item.Field06 = Convert.ToString(reader[44]);
                            item.BarCode = Convert.ToString(reader[45]);
                            item.StandardCost = Convert.ToDecimal(reader[46]);
                            item.BinLocation = Convert.ToString(reader[47]);
                            item.UseItemNumberConvention = Convert.ToBoolean(reader[48]);
                            item.SellUnit = Convert.ToString(reader[49]);
                            item.SellStockUnit = Convert.ToString(reader[50]);
                            item.SellFromStock = Convert.ToDecimal(reader[51]);
                            // The four item segments sit at four consecutive ordinals, 52 to 55 in
                            // this layout.
                            item.ItemSegment1 = Convert.ToString(reader[52]);
                            item.ItemSegment2 = Convert.ToString(reader[53]);
                            item.ItemSegment3 = Convert.ToString(reader[54]);
                            item.ItemSegment4 = Convert.ToString(reader[55]);
                            // A NULL here leaves ItemNumberConvention at whatever value the
                            // InventoryItem constructor gave it.
                            if (!reader.IsDBNull(56))
                            {
                                item.ItemNumberConvention = Convert.ToString(reader[56]);
                            }
                            item.IsSerialType = Convert.ToBoolean(reader[57]);
                            if (!reader.IsDBNull(58))
                            {
                                item.SerialType = Convert.ToString(reader[58]);
                            }
                            item.RepairCharge = Convert.ToDecimal(reader[59]);


                            if (Common.Release == Release.Update_2)
                            {

                                // Because this nested test cannot pass inside the Compact branch,
                                // a Compact item keeps default values for BarCode2 through
                                // WebstoreItem.
                                item.BarCode2 = Convert.ToString(reader[60]);
                                item.VoucherCodeEnabled = Convert.ToBoolean(reader[61]);
                                if (!reader.IsDBNull(62))
                                {
                                    item.VoucherCode = Convert.ToString(reader[62]);
                                }
                                item.DefaultSalesQuantity = Convert.ToDecimal(reader[63]);
                                item.ExtendedDesc = Convert.ToString(reader[64]);
                                item.ExtDescOnSI = Convert.ToBoolean(reader[65]);
                                item.ExtDescOnSO = Convert.ToBoolean(reader[66]);
                                item.ExtDescOnSQ = Convert.ToBoolean(reader[67]);
                                item.ExtDescOnSFHQ = Convert.ToBoolean(reader[68]);
                                item.ExtDescOnCR = Convert.ToBoolean(reader[69]);
                                item.ExtDescOnPI = Convert.ToBoolean(reader[70]);
                                item.ExtDescOnPO = Convert.ToBoolean(reader[71]);
                                item.ExtDescOnPQ = Convert.ToBoolean(reader[72]);
                                item.WebstoreItem = Convert.ToBoolean(reader[73]);
                            }


                        }

                        // For Update_2, the schema version decides the ordinals: below 1205 the
                        // layout matches Compact, and from 1205 on every later field sits one
                        // ordinal lower, with the expense account at reader[4].
                        if (Common.Release == Release.Update_2)
                        {
                            if (Common.DatabaseVersion < 1205)
                            {
                                // This block repeats the Compact mapping ordinal for ordinal, so a
                                // change to either layout has to be made in both places.
                                item.ExpAccount = Convert.ToString(reader[5]);
                                item.CostOnPO = Convert.ToDecimal(reader[6]);
                                item.UseLastPPOnPO = Convert.ToBoolean(reader[7]);
                                item.ReorderQuantity = Convert.ToInt32(reader[8]);
                                item.BuyUnit = Convert.ToString(reader[9]);
                                item.BuyStockUnit = Convert.ToString(reader[10]);
                                item.BuyToStock = Convert.ToDecimal(reader[11]);
                                item.AllowPriceChange = Convert.ToBoolean(reader[12]);
                                item.LastSaleDate = Convert.ToDateTime(reader[13]);
                                item.LastPurchasedDate = Convert.ToDateTime(reader[14]);
                                item.LastPPPerUnit = Convert.ToDecimal(reader[15]);
                                item.Updated = Convert.ToDateTime(reader[16]);
                                item.UseBOM = Convert.ToBoolean(reader[17]);
                                item.BOMQuantity = Convert.ToInt32(reader[18]);
                                item.AdditionalInfo = Convert.ToString(reader[19]);
                                item.InActive = Convert.ToBoolean(reader[20]);
                                item.TotalAvailableQuantity = Convert.ToDecimal(reader[21]);
                                item.TotalAllocatedQuantity = Convert.ToDecimal(reader[22]);
                                item.TotalOnHandQuantity = Convert.ToDecimal(reader[23]);
                                item.TotalOnHandValue = Convert.ToDecimal(reader[24]);
                                item.TotalOnPurchaseOrder = Convert.ToDecimal(reader[25]);
                                item.TotalOpeningQuantity = Convert.ToDecimal(reader[26]);
                                item.TotalOpeningValue = Convert.ToDecimal(reader[27]);
                                item.ValueYearStart = Convert.ToDecimal(reader[28]);
                                item.QuantityYearStart = Convert.ToDecimal(reader[29]);
                                item.AmountSoldYTD = Convert.ToDecimal(reader[30]);
                                item.AmountSoldLY = Convert.ToDecimal(reader[31]);
                                item.QuantitySoldYTD = Convert.ToDecimal(reader[32]);
                                item.QuantitySoldLY = Convert.ToDecimal(reader[33]);
                                item.CostOfGoodsYTD = Convert.ToDecimal(reader[34]);
                                item.CostOfGoodsLY = Convert.ToDecimal(reader[35]);
                                item.TransactionCountYTD = Convert.ToInt64(reader[36]);
                                item.TransactionCountLY = Convert.ToInt64(reader[37]);
                                item.AutoBuild = Convert.ToBoolean(reader[38]);
                                item.Field01 = Convert.ToString(reader[39]);
                                item.Field02 = Convert.ToString(reader[40]);
                                item.Field03 = Convert.ToString(reader[41]);
                                item.Field04 = Convert.ToString(reader[42]);
                                item.Field05 = Convert.ToString(reader[43]);
                                item.Field06 = Convert.ToString(reader[44]);
                                item.BarCode = Convert.ToString(reader[45]);
                                item.StandardCost = Convert.ToDecimal(reader[46]);
                                item.BinLocation = Convert.ToString(reader[47]);
                                item.UseItemNumberConvention = Convert.ToBoolean(reader[48]);
                                item.SellUnit = Convert.ToString(reader[49]);
                                item.SellStockUnit = Convert.ToString(reader[50]);
                                item.SellFromStock = Convert.ToDecimal(reader[51]);
                                item.ItemSegment1 = Convert.ToString(reader[52]);
                                item.ItemSegment2 = Convert.ToString(reader[53]);
                                item.ItemSegment3 = Convert.ToString(reader[54]);
                                item.ItemSegment4 = Convert.ToString(reader[55]);
                                if (!reader.IsDBNull(56))
                                {
                                    item.ItemNumberConvention = Convert.ToString(reader[56]);
                                }
                                item.IsSerialType = Convert.ToBoolean(reader[57]);
                                if (!reader.IsDBNull(58))
                                {
                                    item.SerialType = Convert.ToString(reader[58]);
                                }
                                // RepairCharge at ordinal 59 ends the shared part of this layout;
                                // the fields read from ordinal 60 onward follow it.
                                item.RepairCharge = Convert.ToDecimal(reader[59]);


                                // The enclosing branch already requires Update_2, so this test
                                // always passes and ordinals 60 to 73 are always read in this
                                // layout.
                                if (Common.Release == Release.Update_2)
                                {

                                    item.BarCode2 = Convert.ToString(reader[60]);
                                    item.VoucherCodeEnabled = Convert.ToBoolean(reader[61]);
                                    if (!reader.IsDBNull(62))
                                    {
                                        item.VoucherCode = Convert.ToString(reader[62]);
                                    }
                                    item.DefaultSalesQuantity = Convert.ToDecimal(reader[63]);
                                    item.ExtendedDesc = Convert.ToString(reader[64]);
                                    item.ExtDescOnSI = Convert.ToBoolean(reader[65]);
                                    item.ExtDescOnSO = Convert.ToBoolean(reader[66]);
                                    item.ExtDescOnSQ = Convert.ToBoolean(reader[67]);
                                    item.ExtDescOnSFHQ = Convert.ToBoolean(reader[68]);
                                    item.ExtDescOnCR = Convert.ToBoolean(reader[69]);
                                    item.ExtDescOnPI = Convert.ToBoolean(reader[70]);
                                    item.ExtDescOnPO = Convert.ToBoolean(reader[71]);
                                    item.ExtDescOnPQ = Convert.ToBoolean(reader[72]);
                                    item.WebstoreItem = Convert.ToBoolean(reader[73]);
                                }

                            }
                            else if (Common.DatabaseVersion >= 1205)
                            {
                                // ExpAccount takes ordinal 4, the position that the AccountSet
                                // check skips for this layout.
                                item.ExpAccount = Convert.ToString(reader[4]);
                                item.CostOnPO = Convert.ToDecimal(reader[5]);
                                item.UseLastPPOnPO = Convert.ToBoolean(reader[6]);
                                item.ReorderQuantity = Convert.ToInt32(reader[7]);
                                item.BuyUnit = Convert.ToString(reader[8]);
                                item.BuyStockUnit = Convert.ToString(reader[9]);
                                // Up to StandardCost every field here sits one ordinal below its
                                // pre-1205 position, for example CostOnPO is 5 here and 6 there.
                                item.BuyToStock = Convert.ToDecimal(reader[10]);
                                item.AllowPriceChange = Convert.ToBoolean(reader[11]);
                                item.LastSaleDate = Convert.ToDateTime(reader[12]);
                                item.LastPurchasedDate = Convert.ToDateTime(reader[13]);
                                item.LastPPPerUnit = Convert.ToDecimal(reader[14]);
                                item.Updated = Convert.ToDateTime(reader[15]);
                                item.UseBOM = Convert.ToBoolean(reader[16]);
                                item.BOMQuantity = Convert.ToInt32(reader[17]);
                                item.AdditionalInfo = Convert.ToString(reader[18]);
                                item.InActive = Convert.ToBoolean(reader[19]);
                                item.TotalAvailableQuantity = Convert.ToDecimal(reader[20]);
                                item.TotalAllocatedQuantity = Convert.ToDecimal(reader[21]);
                                item.TotalOnHandQuantity = Convert.ToDecimal(reader[22]);
                                item.TotalOnHandValue = Convert.ToDecimal(reader[23]);
                                item.TotalOnPurchaseOrder = Convert.ToDecimal(reader[24]);
                                item.TotalOpeningQuantity = Convert.ToDecimal(reader[25]);
                                item.TotalOpeningValue = Convert.ToDecimal(reader[26]);
                                item.ValueYearStart = Convert.ToDecimal(reader[27]);
                                item.QuantityYearStart = Convert.ToDecimal(reader[28]);
                                item.AmountSoldYTD = Convert.ToDecimal(reader[29]);
                                item.AmountSoldLY = Convert.ToDecimal(reader[30]);
                                item.QuantitySoldYTD = Convert.ToDecimal(reader[31]);
                                item.QuantitySoldLY = Convert.ToDecimal(reader[32]);
                                item.CostOfGoodsYTD = Convert.ToDecimal(reader[33]);
                                item.CostOfGoodsLY = Convert.ToDecimal(reader[34]);
                                item.TransactionCountYTD = Convert.ToInt64(reader[35]);
                                item.TransactionCountLY = Convert.ToInt64(reader[36]);
                                item.AutoBuild = Convert.ToBoolean(reader[37]);
                                item.Field01 = Convert.ToString(reader[38]);
                                item.Field02 = Convert.ToString(reader[39]);
                                item.Field03 = Convert.ToString(reader[40]);
                                item.Field04 = Convert.ToString(reader[41]);
                                item.Field05 = Convert.ToString(reader[42]);
                                item.Field06 = Convert.ToString(reader[43]);
                                item.BarCode = Convert.ToString(reader[44]);
                                item.StandardCost = Convert.ToDecimal(reader[45]);
                                // BinLocation is not read in this layout, so from here on the
                                // ordinals are two below the pre-1205 ones:
                                // UseItemNumberConvention is 46 here and 48 there.
                                item.UseItemNumberConvention = Convert.ToBoolean(reader[46]);
                                item.SellUnit = Convert.ToString(reader[47]);
                                item.SellStockUnit = Convert.ToString(reader[48]);
                                item.SellFromStock = Convert.ToDecimal(reader[49]);
                                item.ItemSegment1 = Convert.ToString(reader[50]);
                                item.ItemSegment2 = Convert.ToString(reader[51]);
                                item.ItemSegment3 = Convert.ToString(reader[52]);
                                item.ItemSegment4 = Convert.ToString(reader[53]);
                                // A NULL leaves ItemNumberConvention unchanged, just as in the
                                // other layouts.
                                if (!reader.IsDBNull(54))
                                {
                                    item.ItemNumberConvention = Convert.ToString(reader[54]);
                                }
                                item.IsSerialType = Convert.ToBoolean(reader[55]);
                                if (!reader.IsDBNull(56))
                                {
                                    item.SerialType = Convert.ToString(reader[56]);
                                }
                                item.RepairCharge = Convert.ToDecimal(reader[57]);


                                // Reached only inside the Update_2 branch, so this test always
                                // passes.
                                if (Common.Release == Release.Update_2)
                                {

                                    // BarCode2 is at 58 here and at 60 in the pre-1205 layout,
                                    // keeping the offset of two.
                                    item.BarCode2 = Convert.ToString(reader[58]);
                                    item.VoucherCodeEnabled = Convert.ToBoolean(reader[59]);
                                    if (!reader.IsDBNull(60))
                                    {
                                        item.VoucherCode = Convert.ToString(reader[60]);
                                    }
                                    item.DefaultSalesQuantity = Convert.ToDecimal(reader[61]);
                                    item.ExtendedDesc = Convert.ToString(reader[62]);
                                    item.ExtDescOnSI = Convert.ToBoolean(reader[63]);
                                    item.ExtDescOnSO = Convert.ToBoolean(reader[64]);
                                    item.ExtDescOnSQ = Convert.ToBoolean(reader[65]);
                                    item.ExtDescOnSFHQ = Convert.ToBoolean(reader[66]);
                                    item.ExtDescOnCR = Convert.ToBoolean(reader[67]);
                                    item.ExtDescOnPI = Convert.ToBoolean(reader[68]);
                                    item.ExtDescOnPO = Convert.ToBoolean(reader[69]);
                                    item.ExtDescOnPQ = Convert.ToBoolean(reader[70]);
                                    item.WebstoreItem = Convert.ToBoolean(reader[71]);
                                    // DimensionProfileCode and every field after it are read only
                                    // in this layout; Compact and pre-1205 rows leave them at
                                    // their defaults.
                                    item.DimensionProfileCode =Convert.ToString(reader[72]);
                                    // Ordinals 73 and 74 are skipped here, so BOMNotes is read
                                    // from 75 onward.
                                    item.BOMNotes =Convert.ToString(reader[75]);
                                    item.InvExtDescOnBRQ = Convert.ToBoolean(reader[76]);
                                    item.Mass =Convert.ToDecimal(reader[77]);
                                    item.VolumetricWeight=Convert.ToDecimal(reader[78]);
                                    // UnitOfMeasure is separate from the four unit strings that
                                    // default to EA further down; a blank value here stays blank.
                                    item.UnitOfMeasure=Convert.ToString(reader[79]);
                                    item.W =Convert.ToDecimal(reader[80]);
                                    item.H=Convert.ToDecimal(reader[81]);
                                    item.D=Convert.ToDecimal(reader[82]);
                                    // Cube and Factor are copied as stored; nothing here derives
                                    // them from W, H and D.
                                    item.Cube=Convert.ToDecimal(reader[83]);
                                    item.Factor=Convert.ToDecimal(reader[84]);

                                }
                            }
                        }

                        // The version checks from here apply to every release, not only Update_2,
                        // and assume the table is wide enough for these ordinals. Ordinal 85 is
                        // never read.
                        if (Common.DatabaseVersion >= 1253)
                        {
                            // Before version 1253 these nine planning values are not read and keep
                            // the item's defaults.
                            item.OrderLeadTime = Convert.ToDecimal(reader[86]);
                            item.SafetyFactorPer = Convert.ToDecimal(reader[87]);
                            item.DaysSalesInStock = Convert.ToDecimal(reader[88]);
                            item.MinOrderQty  = Convert.ToDecimal(reader[89]);
                            item.NewDailySales = Convert.ToDecimal(reader[90]);
                            item.OldMinLevel = Convert.ToDecimal(reader[91]);
                            item.MinLevel = Convert.ToDecimal(reader[92]);
                            item.OldMaxLevel = Convert.ToDecimal(reader[93]);
                            // Ordinal 95 is left to IsPallet below, which needs a higher version
                            // than this block.
                            item.EconomicOrderQty = Convert.ToDecimal(reader[94]);
                        }

                        // Ordinal 96 is never read; DimProSales and DimProPurchases come from 97
                        // and 98.
                        if (Common.DatabaseVersion > 1256)
                            item.IsPallet = Convert.ToBoolean(reader[95]);

                        // The version tests differ in strictness: 1253 is inclusive, while 1256,
                        // 1266 and 1280 are exclusive, so a database at exactly 1266 reads
                        // IsPallet but not DimProSales or DimProPurchases.
                        if(Common.DatabaseVersion>1266)
                        {

                            item.DimProSales=Convert.ToBoolean(reader[97]);
                            item.DimProPurchases = Convert.ToBoolean(reader[98]);
                        }
                        // InvWCCode needs a version above 1280, so it is read only from 1281 on.
                        if (Common.DatabaseVersion > 1280)
                            item.InvWCCode =Convert.ToString(reader[99]);



                        // A blank unit falls back to EA. These checks run for every row read, so
                        // all four unit strings must have been set by one of the branches above;
                        // if none ran, Length throws on null.
                        if (item.BuyUnit.Length == 0) item.BuyUnit = "EA";
                        if (item.BuyStockUnit.Length == 0) item.BuyStockUnit = "EA";
                        if (item.SellUnit.Length == 0) item.SellUnit = "EA";
                        if (item.SellStockUnit.Length == 0) item.SellStockUnit = "EA";

                        // Close is called only when a row was matched; for a missing part the
                        // using block's dispose closes the reader.
                        reader.Close();
                    }
                }

                // The category lookup runs after the first reader closes, because the shared
                // connection cannot serve two open readers at once. It also runs for parts that do
                // not exist, with an empty category.
                item.Category = Categories.GetDetailsForParts(category, ref connection, ref transaction);

                // Each tblInvEx row names one tax for the part; the names are added in the order
                // the reader returns them.
                string cmdTaxEx = "select strTaxName from tblInvEx where strPartNumber = @strPartNumber";

                // Runs in the same transaction as the main query, so it sees changes made earlier
                // in that transaction.
                SqlCommand taxEx = new SqlCommand(cmdTaxEx, connection, transaction);
                taxEx.Parameters.AddWithValue("@strPartNumber", partNumber);
                // The exemption list is always created, so a part with no exemptions gets an empty
                // list rather than null.
                item.TaxExemptions = new clTaxExemptions();
                using (SqlDataReader reader = taxEx.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        item.TaxExemptions.Add(Convert.ToString(reader[0]));
                    }
                    // When the loop ends the reader is still open, so this test passes and Close
                    // runs before the using block disposes it.
                    if (reader.IsClosed == false)
                    {
                        reader.Close();
                    }
                }
              }

              

                
            catch (Exception ex)
            {
                // The replacement item is never returned, because the next line rethrows.
                // Rethrowing with throw ex resets the exception's stack trace.
                item = new InventoryItem(partNumber);
                throw ex;
            }




            // Reached only when every step succeeded, so the item returned is never null.
            return item;
        }

        /// <summary>
        /// This method returns the description of the given inventory part.
        /// </summary>
        /// <param name="partNumber">Inventory part number whose description is required.</param>
        /// <param name="connection">Database connection.</param>
        /// <returns>Inventory Part Description</returns>
        public static string GetDescriptionforInvParts(string partNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            // Unlike GetDetailsforInvParts, this method opens the connection if it is closed and
            // leaves it open afterwards.
            string retValue = null;

            try
            {
                // Only strDesc is selected, so none of the ordinal or version logic of
                // GetDetailsforInvParts applies here.
                String cmdStmt = @"select strDesc from tblInv where strPartNumber = @strPartNumber";

                // The command is built before the connection is opened; SqlCommand needs an open
                // connection only when it executes.
                SqlCommand sqlCmdMainDetails = new SqlCommand(cmdStmt, connection, transaction);
                sqlCmdMainDetails.Parameters.AddWithValue("@strPartNumber", partNumber);
                // The caller has to close the connection afterwards, including one this call
                // opened.
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }

                // ExecuteScalar returns null when there is no matching part, and Convert.ToString
                // turns that into an empty string, so a missing part and a blank description look
                // the same.
                retValue = Convert.ToString(sqlCmdMainDetails.ExecuteScalar());

            }
            catch (Exception ex)
            {
                // The catch only rethrows, so an error from opening the connection or running the
                // query reaches the caller with its stack trace restarted at this line.
                throw ex;
            }



            // A part whose strDesc is NULL gives DBNull from ExecuteScalar, which Convert.ToString
            // also turns into an empty string.
            return retValue;
        }
    }
}

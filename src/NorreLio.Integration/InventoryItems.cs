/*
 * Loads inventory items from a SQL Server database into InventoryItem objects, choosing column
 * ordinals by Common.Release and Common.DatabaseVersion. GetDetails fills one item from its main
 * row and then looks up its serial or lot kind, its category and its tax exemption names.
 * GetDetailsExt calls GetDetails and adds stock locations, price lists, vendors and images.
 * GetAllItems and GetWebstoreItems collect part numbers and call GetDetailsExt for each one. All
 * four methods share the caller's connection and optional transaction, open the connection only if
 * it is not already open, close only what they opened, and rethrow any exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    partial class InventoryItems
    {
        /// <summary>
        /// Builds one item for partNumber from the joined tblInv/tblInvPrice row, then resolves the
        /// serial type, the category and the tax exemptions. The connection and transaction are
        /// taken by ref so they can be handed on to Categories.GetDetails in the same form; this
        /// method never reassigns them. When no row matches, Exists is false and no item field is
        /// read from the reader, but the category and exemption queries still run.
        /// </summary>
        public static InventoryItem GetDetails(string partNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            InventoryItem item = new InventoryItem(partNumber);

            //check sql connection
            bool closeConnection = true;
            try
            {
                // closeConnection records whether this call did the opening. A connection that is
                // already open belongs to the caller, or to an outer method here such as
                // GetAllItems, and must stay open for its later commands. The finally block
                // therefore closes it only when this method opened it.
                if (connection.State != ConnectionState.Open)
                {
                    closeConnection = true;
                    connection.Open();
                }
                else
                {
                    closeConnection = false;
                }

                // SELECT * over the join returns every tblInv column first, in table order, then
                // the tblInvPrice columns, then the Selling alias. This is why tblInv fields below
                // are read by ordinal and Selling by name. The part number goes in as a parameter,
                // not as text in the query.
                SqlCommand comm = new SqlCommand("SELECT *, ISNULL(tblInvPrice.decSelling, 0) AS Selling FROM tblInv LEFT JOIN tblInvPrice ON tblInv.strPartNumber = tblInvPrice.strPartNumber WHERE tblInv.strPartNumber = @strPartNumber", connection);
                comm.Parameters.AddWithValue("@strPartNumber", partNumber);

                // A command on a connection with a pending local transaction must carry that
                // transaction, or ExecuteReader throws. Every command in this file copies it
                // across when one is given.
                if (transaction != null)
                    comm.Transaction = transaction;

                // Declared outside the reader block because the category is resolved only after
                // this reader is disposed. It stays empty when the item row is missing or column 3
                // is null.
                string categoryName = string.Empty;
                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    // HasRows is checked before Read. A missing part leaves Exists false and skips
                    // every field read below.
                    item.Exists = reader.HasRows;

                    if (item.Exists)
                    {
                        // Only one row is read. The LEFT JOIN yields one row per matching
                        // tblInvPrice row. The tblInv fields are the same on each such row, and
                        // Selling comes from whichever row the server returns first.
                        reader.Read();

                        item.Description = Convert.ToString(reader[1]);
                        // Column 2 holds an integer that is cast straight to ItemTypes. An enum
                        // cast does not check that the value is a defined member.
                        item.Type = (ItemTypes)Convert.ToInt32(reader[2]);

                        if (!reader.IsDBNull(3))
                            categoryName = Convert.ToString(reader[3]);

                        // Column 4 is read as AccountSet in every layout except Update_2 at
                        // DatabaseVersion 1205 or higher, where the block below reads column 4 as
                        // ExpAccount instead. For example, Update_2 at 1204 reads AccountSet here
                        // and ExpAccount from column 5, while Update_2 at 1205 skips this line.
                        // The null guard keeps the item's existing value rather than
                        // Convert.ToString's empty string.
                        if (!reader.IsDBNull(4) && !(Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1205))
                            item.AccountSet = Convert.ToString(reader[4]);

                        // In the Update_1 layout, ordinals 5 to 59 line up with the Update_2
                        // layout below version 1205. Each column must hold a value of the type it
                        // is converted to. A null in a decimal, integer, boolean or date column
                        // makes Convert throw, and the catch then rethrows.
                        if (Common.Release == Release.Update_1)
                        {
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

                            // Columns 56 and 58 are the only nullable columns guarded in this
                            // layout. The guards leave ItemNumberConvention and SerialType
                            // unchanged on null. SerialType, read from 58, drives the serial
                            // lookup that runs after the reader closes.
                            if (!reader.IsDBNull(56))
                                item.ItemNumberConvention = Convert.ToString(reader[56]);

                            item.IsSerialType = Convert.ToBoolean(reader[57]);

                            if (!reader.IsDBNull(58))
                                item.SerialType = Convert.ToString(reader[58]);

                            item.RepairCharge = Convert.ToDecimal(reader[59]);

                            if (Common.Release == Release.Update_2)
                            {
                                item.BarCode2 = Convert.ToString(reader[60]);
                                item.VoucherCodeEnabled = Convert.ToBoolean(reader[61]);

                                if (!reader.IsDBNull(62))
                                    item.VoucherCode = Convert.ToString(reader[62]);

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

                        // For Update_2, the layout depends on DatabaseVersion. Below 1205 the
                        // ordinals match Update_1, with ExpAccount at 5. From 1205 on they start
                        // one lower, with ExpAccount taking column 4, which the AccountSet read
                        // above leaves alone in that case.
                        if (Common.Release == Release.Update_2)
                        {
                            if (Common.DatabaseVersion < 1205)
                            {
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
                                    item.ItemNumberConvention = Convert.ToString(reader[56]);

                                item.IsSerialType = Convert.ToBoolean(reader[57]);

                                if (!reader.IsDBNull(58))
                                    item.SerialType = Convert.ToString(reader[58]);

                                item.RepairCharge = Convert.ToDecimal(reader[59]);

                                if (Common.Release == Release.Update_2)
                                {
                                    // In the layout below version 1205, the Update_2 fields take
                                    // ordinals 60 to 73, from BarCode2 through WebstoreItem.
                                    item.BarCode2 = Convert.ToString(reader[60]);
                                    item.VoucherCodeEnabled = Convert.ToBoolean(reader[61]);

                                    if (!reader.IsDBNull(62))
                                        item.VoucherCode = Convert.ToString(reader[62]);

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
                                // In this layout the ordinals run one below the older layout up to
                                // StandardCost (45 instead of 46). No BinLocation is read, so from
                                // UseItemNumberConvention on they run two below. For example,
                                // RepairCharge sits at 57 instead of 59 and WebstoreItem at 71
                                // instead of 73.
                                item.ExpAccount = Convert.ToString(reader[4]);
                                item.CostOnPO = Convert.ToDecimal(reader[5]);

                                item.UseLastPPOnPO = Convert.ToBoolean(reader[6]);
                                item.ReorderQuantity = Convert.ToInt32(reader[7]);
                                item.BuyUnit = Convert.ToString(reader[8]);
                                item.BuyStockUnit = Convert.ToString(reader[9]);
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
                                item.UseItemNumberConvention = Convert.ToBoolean(reader[46]);
                                item.SellUnit = Convert.ToString(reader[47]);
                                item.SellStockUnit = Convert.ToString(reader[48]);
                                item.SellFromStock = Convert.ToDecimal(reader[49]);
                                item.ItemSegment1 = Convert.ToString(reader[50]);
                                item.ItemSegment2 = Convert.ToString(reader[51]);
                                item.ItemSegment3 = Convert.ToString(reader[52]);
                                item.ItemSegment4 = Convert.ToString(reader[53]);

                                if (!reader.IsDBNull(54))
                                    item.ItemNumberConvention = Convert.ToString(reader[54]);

                                item.IsSerialType = Convert.ToBoolean(reader[55]);

                                if (!reader.IsDBNull(56))
                                    item.SerialType = Convert.ToString(reader[56]);

                                item.RepairCharge = Convert.ToDecimal(reader[57]);

                                if (Common.Release == Release.Update_2)
                                {
                                    item.BarCode2 = Convert.ToString(reader[58]);
                                    item.VoucherCodeEnabled = Convert.ToBoolean(reader[59]);

                                    if (!reader.IsDBNull(60))
                                        item.VoucherCode = Convert.ToString(reader[60]);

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

                                    // From version 1205 the dimension fields follow WebstoreItem:
                                    // DimensionProfileCode is at 72, and the reads resume at 75
                                    // with BOMNotes, ending with Factor at 84.
                                    item.DimensionProfileCode = Convert.ToString(reader[72]);
                                    item.BOMNotes = Convert.ToString(reader[75]);
                                    item.InvExtDescOnBRQ = Convert.ToBoolean(reader[76]);
                                    item.Mass = Convert.ToDecimal(reader[77]);
                                    item.VolumetricWeight = Convert.ToDecimal(reader[78]);
                                    item.UnitOfMeasure = Convert.ToString(reader[79]);
                                    item.W = Convert.ToDecimal(reader[80]);
                                    item.H = Convert.ToDecimal(reader[81]);
                                    item.D = Convert.ToDecimal(reader[82]);
                                    item.Cube = Convert.ToDecimal(reader[83]);
                                    item.Factor = Convert.ToDecimal(reader[84]);
                                }
                            }
                        }

                        // This block and the three after it run for any release and read fixed
                        // ordinals, so they depend only on the version thresholds. The first
                        // threshold uses >= and the later ones use >. At version 1256, ordinals 86
                        // to 94 are read but IsPallet is not; at 1257, IsPallet at 95 is read as
                        // well.
                        if (Common.DatabaseVersion >= 1253)
                        {
                            item.OrderLeadTime = Convert.ToDecimal(reader[86]);
                            item.SafetyFactorPer = Convert.ToDecimal(reader[87]);
                            item.DaysSalesInStock = Convert.ToDecimal(reader[88]);
                            item.MinOrderQty = Convert.ToDecimal(reader[89]);
                            item.NewDailySales = Convert.ToDecimal(reader[90]);
                            item.OldMinLevel = Convert.ToDecimal(reader[91]);
                            item.MinLevel = Convert.ToDecimal(reader[92]);
                            item.OldMaxLevel = Convert.ToDecimal(reader[93]);
                            item.EconomicOrderQty = Convert.ToDecimal(reader[94]);
                        }

                        if (Common.DatabaseVersion > 1256)
                        {
                            item.IsPallet = Convert.ToBoolean(reader[95]);
                        }

                        // Above version 1266 the two dimension-profile flags come from 97 and 98.
                        // Above 1280, InvWCCode comes from 99. So at exactly 1280, ordinals 97 and
                        // 98 are read but 99 is not.
                        if (Common.DatabaseVersion > 1266)
                        {
                            item.DimProSales = Convert.ToBoolean(reader[97]);
                            item.DimProPurchases = Convert.ToBoolean(reader[98]);
                        }

                        if (Common.DatabaseVersion > 1280)
                        {
                            item.InvWCCode = Convert.ToString(reader[99]);
                        }

                        // Read by name because the alias comes after every joined column, so its
                        // ordinal shifts with the table layouts. ISNULL turns a missing price row
                        // into 0. An item with no tblInvPrice row gets Selling 0 instead of a
                        // conversion error on null.
                        item.Selling = Convert.ToDecimal(reader["Selling"]);

                        // Convert.ToString turns a null column into an empty string, so a unit
                        // stored as null or empty becomes "EA" here. The four units are defaulted
                        // independently. For example, BuyUnit "BOX" with an empty BuyStockUnit
                        // gives BOX and EA.
                        if (item.BuyUnit.Length == 0)
                            item.BuyUnit = "EA";

                        if (item.BuyStockUnit.Length == 0)
                            item.BuyStockUnit = "EA";

                        if (item.SellUnit.Length == 0)
                            item.SellUnit = "EA";

                        if (item.SellStockUnit.Length == 0)
                            item.SellStockUnit = "EA";

                        reader.Close(); //just to make sure its closed
                    }
                }

                // serialLotType starts at 0, so a serial type name with no matching row in
                // tblInvSerialTypes is reported as "serial". An intType of 1 gives "lot". Any
                // other value leaves ItemSerialOrLOTType unset.
                int serialLotType = 0;
                // Runs only when a serial type name was read. An empty or whitespace name skips
                // the lookup and leaves ItemSerialOrLOTType unset. The main reader has already
                // been disposed, so this command can run on the same connection.
                if (!string.IsNullOrWhiteSpace(item.SerialType))
                {
                    SqlCommand serialTypeCommand = new SqlCommand("select intType from tblInvSerialTypes where strInvSerialType = @strInvSerialType", connection);
                    serialTypeCommand.Parameters.AddWithValue("@strInvSerialType", item.SerialType);

                    if (transaction != null)
                        serialTypeCommand.Transaction = transaction;

                    using (SqlDataReader reader = serialTypeCommand.ExecuteReader())
                    {
                        if (reader.HasRows)
                        {
                            reader.Read();

                            serialLotType = Convert.ToInt32(reader[0]);

                            reader.Close(); //just to make sure its closed
                        }
                    }

                    if (serialLotType == (int)NorreLio.Classes.mEntEnums.PL_SerialLotType.SERIAL)
                        item.ItemSerialOrLOTType = "serial";
                    else if (serialLotType == (int)NorreLio.Classes.mEntEnums.PL_SerialLotType.LOT)
                        item.ItemSerialOrLOTType = "lot";
                }

                // Called after the main reader is disposed and given the shared connection and
                // transaction. categoryName is empty here when the item row was missing or its
                // category column was null.
                item.Category = Categories.GetDetails(categoryName, ref connection, ref transaction);

                //get all the tax exemptions
                comm = new SqlCommand("select strTaxName from tblInvEx where strPartNumber = @strPartNumber", connection);
                // comm is reused for the exemption query. Rows are matched on partNumber directly,
                // not on the item row, so exemptions load even when Exists is false.
                comm.Parameters.AddWithValue("@strPartNumber", partNumber);

                if (transaction != null)
                    comm.Transaction = transaction;

                // A new collection is assigned on every call. It ends up with one entry per
                // tblInvEx row for this part, in the order the server returns them, including any
                // repeated names.
                item.TaxExemptions = new clTaxExemptions();

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        item.TaxExemptions.Add(Convert.ToString(reader[0]));
                    }

                    if (reader.IsClosed)
                        reader.Close();
                }
            }
            catch (Exception ex)
            {
                item = new InventoryItem(partNumber);
                // The exception goes to the caller. The finally block runs first and closes the
                // connection if this call opened it.
                throw ex;
            }
            finally
            {
                //close the connection if it was opened
                if (closeConnection && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            // Reached only when every query above succeeded. A missing part still returns an item,
            // with Exists false.
            return item;
        }

        /// <summary>
        /// Adds per-location stock, price lists, vendors and images to the item built by
        /// GetDetails. GetDetails runs before this method checks the connection. With a closed
        /// connection, GetDetails opens and closes it, and this method then opens it a second time.
        /// With an open connection, both calls share it and neither closes it.
        /// </summary>
        public static InventoryItem GetDetailsExt(string partNumber, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            InventoryItem item = GetDetails(partNumber, ref connection, ref transaction);

            //check sql connection
            bool closeConnection = true;
            try
            {
                // Same open-only-if-needed rule as GetDetails. GetDetails has already closed a
                // connection it opened, so this check sees the caller's original state.
                if (connection.State != ConnectionState.Open)
                {
                    closeConnection = true;
                    connection.Open();
                }
                else
                {
                    closeConnection = false;
                }

                //get all the location details for this item
                SqlCommand comm = new SqlCommand("select * from tblInvExt where strPartNumber = @strPartNumber", connection);
                comm.Parameters.AddWithValue("@strPartNumber", partNumber);

                if (transaction != null)
                    comm.Transaction = transaction;

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Each tblInvExt row becomes one ItemLocation, read by ordinal. Columns 1
                        // to 9 give the name, quantities, values and reorder quantity.
                        ItemLocation loc = new ItemLocation();

                        loc.Name = Convert.ToString(reader[1]);
                        loc.QuantityAvailable = Convert.ToDecimal(reader[2]);
                        loc.QuantityAllocated = Convert.ToDecimal(reader[3]);
                        loc.OnHandQuantity = Convert.ToDecimal(reader[4]);
                        loc.OnHandValue = Convert.ToDecimal(reader[5]);
                        loc.QuantityOnPurchaseOrder = Convert.ToDecimal(reader[6]);
                        loc.OpeningQuantity = Convert.ToDecimal(reader[7]);
                        loc.OpeningValue = Convert.ToDecimal(reader[8]);
                        loc.ReorderQuantity = Convert.ToInt32(reader[9]);

                        // From version 1253, columns 12 and 13 add MaxLevel and MinLevel. Below
                        // that version both keep whatever ItemLocation starts with.
                        if (Common.DatabaseVersion >= 1253)
                        {
                            loc.MaxLevel = Convert.ToDecimal(reader[12]);
                            loc.MinLevel = Convert.ToDecimal(reader[13]);
                        }

                        item.ItemLocations.Add(loc);
                    }

                    reader.Close(); //just to make sure its closed
                }

                //get all the pricelist details for this item
                comm = new SqlCommand("select * from tblInvPrice where strPartNumber = @strPartNumber", connection);
                comm.Parameters.AddWithValue("@strPartNumber", partNumber);

                if (transaction != null)
                    comm.Transaction = transaction;

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        ItemPricelist prc = new ItemPricelist();

                        // Price lists are read by column name, so they do not depend on the column
                        // order of tblInvPrice. Each price row adds one ItemPricelist, and an item
                        // with no price rows gets an empty set.
                        prc.Name = Convert.ToString(reader["strPricelist"]);
                        prc.SellingPrice = Convert.ToDecimal(reader["decSelling"]);

                        item.ItemPricelists.Add(prc);
                    }

                    reader.Close(); //just to make sure its closed
                }

                //get all the vendor details for this item
                comm = new SqlCommand("select * from tblInvVend where strPartNumber = @strPartNumber", connection);
                comm.Parameters.AddWithValue("@strPartNumber", partNumber);


                if (transaction != null)
                    comm.Transaction = transaction;

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        ItemVendor vnd = new ItemVendor();

                        // The vendor here is only built from the code in column 1. The loop after
                        // this reader closes replaces it with the record that Vendors.GetDetails
                        // returns for vnd.Vendor.Number.
                        vnd.Vendor = new AP.Vendor(Convert.ToString(reader[1]));
                        vnd.Number = Convert.ToString(reader[3]);
                        vnd.Description = Convert.ToString(reader[4]);
                        vnd.WarrentyDays = Convert.ToInt32(reader[5]);
                        vnd.Price = Convert.ToDecimal(reader[6]);
                        vnd.IsPreferred = Convert.ToBoolean(reader[7]);
                        vnd.DiscountPercentage = Convert.ToDecimal(reader[8]);

                        // LocalPrice and LandedCostFactor are read only under Update_2. Under any
                        // other release they are not assigned here.
                        if (Common.Release == Release.Update_2)
                        {
                            vnd.LocalPrice = Convert.ToDecimal(reader[9]);
                            vnd.LandedCostFactor = Convert.ToDecimal(reader[10]);
                        }

                        item.ItemVendors.Add(vnd);
                    }

                    reader.Close(); //just to make sure its closed
                }

                //fill in the vendors
                foreach (ItemVendor vnd in item.ItemVendors)
                {
                    // Runs after the vendor reader is disposed, so Vendors.GetDetails can use the
                    // shared connection with no reader open on it. SqlClient rejects a new command
                    // while a reader is open unless multiple active result sets are enabled. Each
                    // vendor row costs one more lookup, so three vendor rows mean three extra
                    // calls.
                    AP.Vendor _vendor = NorreLio.Integration.AP.Vendors.GetDetails(vnd.Vendor.Number, ref connection, ref transaction);
                    vnd.Vendor = _vendor;
                }

                // Stays false below version 1416, so images are always loaded there.
                bool exclude = false;

                if (Common.DatabaseVersion >= 1416)
                {
                    SqlCommand excludeImages = new SqlCommand("SELECT bitInvImgExcludeAPI FROM tblCoOpts", connection);

                    if (transaction != null)
                        excludeImages.Transaction = transaction;

                    // The options query has no filter. ExecuteScalar returns the first column of
                    // the first row, and returns null when there are no rows. Convert.ToBoolean
                    // turns a null reference into false, so an empty tblCoOpts still lets images
                    // load.
                    exclude = Convert.ToBoolean(excludeImages.ExecuteScalar());
                } 

                if (!exclude)
                {
                    //get all the invimg
                    comm = new SqlCommand("select * from tblInvImg where strPartNumber = @strPartNumber", connection);
                    comm.Parameters.AddWithValue("@strPartNumber", partNumber);

                    if (transaction != null)
                        comm.Transaction = transaction;

                    //read the data
                    using (SqlDataReader reader = comm.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            ItemImage img = new ItemImage();

                            img.ID = Convert.ToInt32(reader[0]);
                            // The bytes in column 2 become a Base64 string, so the image is
                            // carried as text on ItemImage.Data. Column 0 gives the ID and column
                            // 3 the default flag.
                            img.Data = Convert.ToBase64String((byte[])reader[2]);
                            img.IsDefault = Convert.ToBoolean(reader[3]);

                            item.ItemImages.Add(img);
                        }

                        reader.Close(); //just to make sure its closed
                    }
                }
            }
            catch (Exception ex)
            {
                item = new InventoryItem(partNumber);
                // As in GetDetails, the exception reaches the caller only after the finally block
                // has closed a connection this call opened.
                throw ex;
            }
            finally
            {
                //close the connection if it was opened
                if (closeConnection && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            return item;
        }

        /// <summary>
        /// Returns a fully loaded item, through GetDetailsExt, for each tblInv row whose intType is
        /// 1 or 4, in the order the server returns the part numbers. A failure on any one item ends
        /// the whole call with an exception, and no partial list is returned.
        /// </summary>
        public static List<InventoryItem> GetAllItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<InventoryItem> items = new List<InventoryItem>();

            //check sql connection
            bool closeConnection = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    closeConnection = true;
                    connection.Open();
                }
                else
                {
                    closeConnection = false;
                }

                SqlCommand comm = new SqlCommand("select strPartNumber from tblInv where intType in (1, 4)", connection);

                if (transaction != null)
                    comm.Transaction = transaction;

                // Part numbers are gathered and the reader disposed before any item is loaded,
                // because GetDetailsExt runs its own commands on this same connection.
                List<string> partNums = new List<string>();

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        partNums.Add(Convert.ToString(reader[0]));
                    }

                    reader.Close(); //just to make sure its closed
                }

                InventoryItem item = null;

                //now loop through each one and create the object
                foreach (string partNum in partNums)
                {
                    // The connection is open at this point, so the nested GetDetailsExt and
                    // GetDetails calls see it open and leave it open. It is therefore opened and
                    // closed at most once for the whole list, not once per item. Each item still
                    // costs several queries, plus one vendor lookup per vendor row.
                    item = InventoryItems.GetDetailsExt(partNum, ref connection, ref transaction);
                    items.Add(item);
                }
            }
            catch (Exception ex)
            {
                items = new List<InventoryItem>();
                throw ex;
            }
            finally
            {
                //close the connection if it was opened
                if (closeConnection && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            return items;
        }

        /// <summary>
        /// Works like GetAllItems, but selects part numbers whose bitWebstoreItem column is 1,
        /// whatever their intType. The filter reads the column directly, whereas item.WebstoreItem
        /// is set by GetDetails only under Update_2.
        /// </summary>
        public static List<InventoryItem> GetWebstoreItems(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<InventoryItem> items = new List<InventoryItem>();

            //check sql connection
            bool closeConnection = true;
            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    closeConnection = true;
                    connection.Open();
                }
                else
                {
                    closeConnection = false;
                }

                // A part number that appears on several rows would be loaded and added once per
                // row, since the list is not de-duplicated.
                SqlCommand comm = new SqlCommand("select strPartNumber from tblInv where bitWebstoreItem = 1", connection);

                if (transaction != null)
                    comm.Transaction = transaction;

                List<string> partNums = new List<string>();

                //read the data
                using (SqlDataReader reader = comm.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        partNums.Add(Convert.ToString(reader[0]));
                    }

                    reader.Close(); //just to make sure its closed
                }

                InventoryItem item = null;

                //now loop through each one and create the object
                foreach (string partNum in partNums)
                {
                    // The connection opened above stays open through every nested call, and each
                    // item is loaded with its locations, price lists, vendors and, unless
                    // excluded, its images.
                    item = InventoryItems.GetDetailsExt(partNum, ref connection, ref transaction);
                    items.Add(item);
                }
            }
            catch (Exception ex)
            {
                items = new List<InventoryItem>();
                throw ex;
            }
            finally
            {
                //close the connection if it was opened
                if (closeConnection && connection.State != ConnectionState.Closed)
                    connection.Close();
            }

            return items;
        }
    }
}

// ReSharper disable InconsistentNaming

using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using NorreLio.Classes;

namespace NorreLio.Integration
{
    partial class InventoryItems
    {
        /// <summary>
        /// Saves one inventory item inside the caller's open connection and transaction, inserting
        /// on Action.Save and updating on Action.Update. For a new item it picks a default account
        /// set and category, writes the tblInv row, seeds one zero-price row per price list and one
        /// tblInvExt row per location, then applies the item's default locations and bins. It
        /// returns true only when the tblInv statement affected at least one row. Every step runs
        /// inside the caller's transaction, so committing or rolling back is left to the caller.
        /// </summary>
        public static bool Save(Action action, InventoryItem inventoryItem, ref SqlConnection connection, ref SqlTransaction transaction, out InventoryItem newInventoryItem)
        {
            // The result starts false and is replaced by the tblInv outcome only after every
            // follow-on step has finished. If any step throws, the catch block rethrows, so the
            // caller gets an exception instead of a return value.
            bool functionReturnValue = false;

            // Everything from the first lookup to the last bin row runs inside this try. A failure
            // at any step, including the user-facing validation throws, reaches the catch with the
            // earlier statements already executed and still pending in the caller's transaction.
            try
            {
                // Location names read from tblInvLoc. The list is filled only on the Save path and
                // later seeds one tblInvExt row per location for ITEM types. On Update it stays
                // empty and is never read.
                List<string> locations = new List<string>();
                // Pairs of price-list key and price-list name, kept in reader order. The list is
                // filled only on Save. Each pair becomes one zero-price tblInvPrice row, and only
                // after the tblInv insert reports an affected row.
                List<KeyValuePair<String, String>> pricelists  = new List<KeyValuePair<String, String>>();
                // The single command for the tblInv statement. Its text is chosen from the action,
                // the release and DatabaseVersion, and its parameters are added afterwards so that
                // they match whichever text was picked.
                SqlCommand command;
                // True when the tblInv statement reports at least one affected row. It gates the
                // price, location and bin steps and then becomes both the item's Exists flag and
                // the method's return value.
                bool result;
                // Only a new item needs the location list, the price-list list, a default account
                // set and a category, so these lookups run before the insert text is chosen. On
                // Update the item's own AccountSet and Category are written exactly as the caller
                // passed them.
                if (action == Action.Save)
                {
                    #region SAVE
                    {
                        // The command is given the caller's transaction. SqlClient refuses to run
                        // a command on a connection with a pending local transaction unless that
                        // transaction is attached, so leaving it out would make this read throw.
                        SqlCommand cmd = new SqlCommand("select strLocName from tblInvLoc", connection, transaction);
                        // The reader is read to the end and closed before any other command runs.
                        // Without multiple active result sets, a connection allows only one open
                        // reader at a time, and the next command on it would fail.
                        using (SqlDataReader dr = cmd.ExecuteReader())
                        {
                            // Each row yields one name. An empty tblInvLoc leaves the list empty,
                            // and then no tblInvExt rows are inserted for the new item.
                            while (dr.Read())
                            {
                                // Convert.ToString turns a DBNull name into an empty string
                                // instead of throwing, so such a row still adds a location entry,
                                // with an empty name.
                                locations.Add(Convert.ToString(dr[0]));
                            }

                            dr.Close();
                        }

                        // Below schema 1220 the price-list key is only the row's position as text,
                        // so three price lists give the keys "0", "1" and "2". That key is never
                        // written below 1220, because line 586 adds @uidPriceBasedID only from
                        // 1220 on.
                        if (Common.DatabaseVersion < 1220)
                        {
                            // Below 1220 only the price-list name is read. The key is made from
                            // the row's index and is not taken from the table.
                            SqlCommand cmd1 = new SqlCommand("select strPriceList from tblPricelists", connection, transaction);
                            using (SqlDataReader dr = cmd1.ExecuteReader())
                            {
                                // The counter starts at 0 for this query, so the first key is "0".
                                // It is used only to build the key and as the insert position.
                                int count = 0;
                                while (dr.Read())
                                {
                                    // count always equals the list length here, so this Insert
                                    // appends and keeps the reader's row order.
                                    pricelists.Insert(count,
                                        new KeyValuePair<string, string>((count).ToString(), Convert.ToString(dr[0])));
                                    // Incrementing after the Insert keeps each key equal to the
                                    // zero-based index of its own pair in the list.
                                    count++;
                                }

                                dr.Close();
                            }
                        }
                        // From 1220 the key is the price list's uidPriceBasedID, which the price
                        // insert at line 588 writes as its first value. These two checks are
                        // complementary, so exactly one of them fills the list.
                        if (Common.DatabaseVersion >= 1220)
                        {
                            // From 1220 the first column supplies the key. Both columns pass
                            // through Convert.ToString, so the key is held as text whatever its
                            // stored type, and it is later bound back as a string parameter.
                            SqlCommand cmd2 = new SqlCommand("SELECT uidPriceBasedID, strPricelist FROM tblPricelists",
                                connection, transaction);
                            using (SqlDataReader dr = cmd2.ExecuteReader())
                            {
                              // This counter is only an insert position. Because it always equals
                              // the list length, rows are appended in reader order, just as in the
                              // branch below 1220.
                              int count = 0;
                                while (dr.Read())
                                {
                                    // A DBNull in either column becomes an empty string through
                                    // Convert.ToString, so such a row still gives a pair, with an
                                    // empty key or name.
                                    pricelists.Insert(count, new KeyValuePair<string, string>(Convert.ToString(dr[0]), Convert.ToString(dr[1])));
                                    count++;
                                }

                                dr.Close();
                            }
                        }

                            // A new item gets the first active account set whose service flag
                            // matches the item type. When no row matches, ExecuteScalar returns
                            // null and Convert.ToString turns it into an empty string, which the
                            // length check below rejects.
                            SqlCommand accountSetCommand = new SqlCommand(
                                    "select top 1 strAcctSet from tblAccountSets where blnInactive = 0 and blnService = @blnService",
                                    connection, transaction);
                            // The flag is true only when the item's type is SERVICE. Any other
                            // type, ITEM included, asks for a non-service account set. The bool is
                            // bound as a bit parameter.
                            accountSetCommand.Parameters.AddWithValue("@blnService", inventoryItem.Type == ItemTypes.SERVICE);
                            // The query runs on every Save, so whatever AccountSet the caller put
                            // on the item is replaced by the value found here. That value also
                            // seeds each location row in tblInvExt from 1200.
                            inventoryItem.AccountSet = Convert.ToString(accountSetCommand.ExecuteScalar());
                            // Convert.ToString never returns null, so Length can be read here
                            // without a null check.
                            if (inventoryItem.AccountSet.Length == 0)
                            {
                                // The throw also covers account sets that exist but none of which
                                // is active with the matching service flag, because the query
                                // returns no row either way. Nothing has been written yet at this
                                // point.
                                throw new InvalidUserOperationException("No Account Sets found in the system.");
                            }

                            // A new item always gets the first active category. The Exists check
                            // turns an empty category table into a user-facing error before
                            // anything is written.
                            inventoryItem.Category = Categories.GetFirstActiveCategory(ref connection, ref transaction);
                            // The caller's Category is replaced on every Save, just as AccountSet
                            // is. The stored value is later taken from Category.Name.
                            if (!inventoryItem.Category.Exists)
                            {
                                // This throw also happens before the tblInv insert, so the
                                // transaction holds only reads when the caller handles it.
                                throw new InvalidUserOperationException("No Categories found in the system.");
                            }
                    }
                    #endregion
                }

                // One command object serves the insert or the update, whichever is chosen.
                command = new SqlCommand();
                // The connection passed by ref is attached directly. The statement therefore runs
                // on the same connection as the earlier lookups and sees their context.
                command.Connection = connection;
                // Attaching the caller's transaction keeps the tblInv statement and every later
                // write in one unit that the caller commits or rolls back.
                command.Transaction = transaction;
                #region INSERT
                // Only Version_5 is tested by name. Every other release value takes the else
                // branch and gets its text from the DatabaseVersion ranges.
                if (action == Action.Save)
                    {
                    // Every insert text uses positional VALUES with no column list. The number and
                    // order of values must therefore match the tblInv columns for that schema
                    // version exactly, and adding a column means adding a new version branch.
                    if (Common.Release == Release.Version_5)
                    {
// ReSharper disable once RedundantStringFormatCall
                        command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge)";
                    }
                    else//Update_2
                    {
                        // The version ranges are half-open and follow on from one another, so
                        // exactly one branch sets CommandText for any Update_2 database. The last
                        // branch at line 272 has no upper bound.
                        if (Common.DatabaseVersion < 1102)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge)";
                        }

                        // From 1102 the text gains @strBarCode2 as a 61st value. The base text
                        // ends at @decRepairCharge with 60 values, and its parameter is bound from
                        // 1102 on, further down.
                        if (Common.DatabaseVersion >= 1102 && Common.DatabaseVersion < 1131)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2)";
                        }

                        // At 1131 three values are appended, @bitVoucherEnabled, @strVoucherCode
                        // and @decDefSaleQty, for 64 in all. All three parameters are bound
                        // together from 1131.
                        if (Common.DatabaseVersion >= 1131 && Common.DatabaseVersion < 1133)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty)";
                        }

                        // At 1133 nine values are appended, @strExtendedDesc and eight bit flags,
                        // which brings the total to 73. The same nine are bound together from 1133
                        // further down.
                        if (Common.DatabaseVersion >= 1133 && Common.DatabaseVersion < 1135)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode,@decDefSaleQty,  @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ)";
                        }

                        // At 1135 @bitWebstoreItem is appended, for 74 values.
                        if (Common.DatabaseVersion >= 1135 && Common.DatabaseVersion < 1142)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode,@decDefSaleQty,  @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem)";
                        }

                        // At 1142 @strDimProCode is appended, for 75 values. This insert range
                        // ends at 1173, but the matching update range runs to 1200, because the
                        // next two columns are never part of an update.
                        if (Common.DatabaseVersion >= 1142 && Common.DatabaseVersion < 1173)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode)";
                        }

                        // At 1173 @strRSTTerminalSync is appended, for 76 values. Its parameter is
                        // bound only on Save, with a single space.
                        if (Common.DatabaseVersion >= 1173 && Common.DatabaseVersion < 1176)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync)";
                        }

                        // At 1176 @intDecimalQuantity is appended, for 77 values. Its parameter is
                        // bound only on Save, with the string "2".
                        if (Common.DatabaseVersion >= 1176 && Common.DatabaseVersion < 1200)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @strAcctSet, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @strBinLoc, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity)";
                        }

                        // From schema 1200, @strAcctSet and @strBinLoc are no longer in tblInv.
                        // The account set and bin are written per location in tblInvExt instead,
                        // at line 606.
                        if (Common.DatabaseVersion >= 1200 && Common.DatabaseVersion < 1206)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity, @strBOMNotes)";
                        }

                        // At 1206 @bitInvExtDescOnBRQ is appended. With two placeholders dropped
                        // and @strBOMNotes added at 1200, the count is back to 77.
                        if (Common.DatabaseVersion >= 1206 && Common.DatabaseVersion < 1212)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost, @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity, @strBOMNotes, @bitInvExtDescOnBRQ)";
                        }

                        // At 1212 eight placeholders from @decMass to @decFactor are appended, for
                        // 85 values. This is the last range where every value comes from a
                        // parameter.
                        if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1253)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor)";
                        }
                        // The trailing literals fill newer tblInv columns with fixed defaults
                        // instead of item values. Each later range appends the value for the
                        // column that range added.
                        if (Common.DatabaseVersion >= 1253 && Common.DatabaseVersion < 1256)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1)";
                        }
                        // This adds one literal 0 after the ten literals added at 1253, for 96
                        // values. For example, a database at 1257 matches only this range, because
                        // it fails the upper bound above and the lower bound below.
                        if (Common.DatabaseVersion >= 1256 && Common.DatabaseVersion < 1259)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0)";
                        }
                        // At 1259 a literal 1 is appended, for 97 values.
                        if (Common.DatabaseVersion >= 1259 && Common.DatabaseVersion < 1266)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1)";
                        }
                        // At 1266 two literal zeros are appended at once, for 99 values.
                        if (Common.DatabaseVersion >= 1266 && Common.DatabaseVersion < 1281)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0)";
                        }
                        // At 1281 NULL is appended, so that new column is left empty instead of
                        // zero.
                        if (Common.DatabaseVersion >= 1281 && Common.DatabaseVersion < 1283)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL)";
                        }
                        // At 1283 a literal 0 is appended, for 101 values.
                        if (Common.DatabaseVersion >= 1283 && Common.DatabaseVersion < 1288)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0)";
                        }
                        // At 1288 another 0 is appended, for 102 values. For example,
                        // DatabaseVersion 1300 lands here, so the statement ends with
                        // ...,NULL,0,0).
                        if (Common.DatabaseVersion >= 1288 && Common.DatabaseVersion < 1304)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0)";
                        }
                        // At 1304 NULL is appended, for 103 values.
                        if (Common.DatabaseVersion >= 1304 && Common.DatabaseVersion < 1311)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL)";
                        }
                        // At 1311 another NULL is appended, for 104 values.
                        if (Common.DatabaseVersion >= 1311 && Common.DatabaseVersion < 1315)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL)";
                        }
                    // At 1315 the decimal literal 0.00 is appended, for 105 values.
                    if (Common.DatabaseVersion >= 1315 && Common.DatabaseVersion < 1320)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory, @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00)";
                        }
                        // At 1320 @strSubCategoryGroup is appended, for 106 values. It is the only
                        // parameter placeholder added after 1212, and its parameter is bound from
                        // 1320 on.
                        if (Common.DatabaseVersion >= 1320 && Common.DatabaseVersion < 1322)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup)";
                        }
                      // At 1322 two values are appended, 0 and NULL, for 108 in all.
                      if (Common.DatabaseVersion >= 1322 && Common.DatabaseVersion < 1324)
                      {
// ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL)";
                      }
                        // At 1324 a literal 0 is appended, for 109 values.
                        if (Common.DatabaseVersion >= 1324 && Common.DatabaseVersion < 1328)
                        {
                            // ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0)";
                        }
                      // At 1328 another 0 is appended, for 110 values.
                      if (Common.DatabaseVersion >= 1328 && Common.DatabaseVersion < 1335)
                        {
// ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0)";
                      }
                      // At 1335 GetDate() is appended, so that column gets the database server's
                      // current time at the moment of the insert, not a value from the client.
                      if (Common.DatabaseVersion >= 1335 && Common.DatabaseVersion < 1338)
                      {
// ReSharper disable once RedundantStringFormatCall
                        command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate())";
                      }
                      // At 1338 a literal 0 is appended, for 112 values.
                      if (Common.DatabaseVersion >= 1338 && Common.DatabaseVersion < 1361)
                      {
// ReSharper disable once RedundantStringFormatCall
                        command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0)";
                      }
                      // At 1361 NULL is appended, for 113 values.
                      if (Common.DatabaseVersion >= 1361 && Common.DatabaseVersion < 1371)
                      {
                          // ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0,NULL)";
                      }
                      // At 1371 a literal 0 is appended, for 114 values.
                      if (Common.DatabaseVersion >= 1371 && Common.DatabaseVersion < 1402)
                      {
                          // ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0,NULL,0)";
                      }
                      // At 1402 two empty-string literals are appended. They are stored as empty
                      // strings, not as NULL, for 116 values.
                      if (Common.DatabaseVersion >= 1402 && Common.DatabaseVersion < 1412)
                      {
                          // ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0,NULL,0,'','')";
                      }
                      // At 1412 four values are appended, one empty string and three NULLs, for
                      // 120 values. The open-ended range that follows adds one more NULL, for 121.
                      if (Common.DatabaseVersion >= 1412 && Common.DatabaseVersion < 1423)
                      {
                          // ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0,NULL,0,'','','',NULL,NULL,NULL)";
                      }
                    // This is an open-ended range. A schema change that adds a tblInv column needs
                    // this upper bound closed and a new branch added after it.
                    if (Common.DatabaseVersion >= 1423)
                    {
                        // ReSharper disable once RedundantStringFormatCall
                        command.CommandText = @"insert into tblInv values (@strPartNumber, @strDesc, @intType, @strCategory,  @intExpAcct, @decCostOnPO, @bitUseLPPOnPO, @intReorderQty, @strBuyUnit, @strStockUnit, @decBuyToStock, @bitAllowPriceChg, @dteDateLastSale, @dteLastPurchase, @decLastPPUnit, @dteLastUpdated, @bitUseBOM, @intBOMQty, @strAddInfo, @bitInactive, @decSumAvail, @decSumAlloc, @decSumOnHand, @decSumValue, @decSumOnOrder, @decSumOpenQty, @decSumOpenValue, @decSumValYearStart, @decSumQtyYearStart, @decSumAmtSoldYTD, @decSumAmtSoldLY, @decSumQtySoldYTD, @decSumQtySoldLY, @decSumCOGSYTD, @decSumCOGSLY, @intSumNumTransYTD, @intSumNumTransLY, @bitAutoBuild, @strField1, @strField2, @strField3, @strField4, @strField5, @strField6, @strBarCode, @decStandardCost,  @bitItemNumConvUsed, @strSellUnit, @strSellStockUnit, @decSellFromStock, @strItemSegment1, @strItemSegment2, @strItemSegment3, @strItemSegment4, @strInvNumConv, @bitInvSerialType, @strInvSerialType, @decRepairCharge, @strBarCode2, @bitVoucherEnabled, @strVoucherCode, @decDefSaleQty, @strExtendedDesc, @bitInvExtDescOnSI, @bitInvExtDescOnSO, @bitInvExtDescOnSQ, @bitInvExtDescOnSFHQ, @bitInvExtDescOnCR, @bitInvExtDescOnPI, @bitInvExtDescOnPO, @bitInvExtDescOnPQ, @bitWebstoreItem, @strDimProCode, @strRSTTerminalSync, @intDecimalQuantity,@strBOMNotes,@bitInvExtDescOnBRQ,@decMass,@decVolumetricWeight,@strUnitOfMeasure,@decW,@decH,@decD,@decCube,@decFactor,0,0,0,0,0,0,0,0,0,1,0,1,0,0,NULL,0,0,NULL,NULL,0.00,@strSubCategoryGroup,0,NULL,0,0,GetDate(),0,NULL,0,'','','',NULL,NULL,NULL,NULL)";
                    }
                    }
                }
                else if(action == Action.Update)
                {
                    // The Version_5 update sets the same 59 columns that the base insert fills,
                    // leaving out strPartNumber. The part number serves only as the WHERE key, so
                    // an update can never rename a part.
                    if (Common.Release == Release.Version_5)
                    {
// ReSharper disable once RedundantStringFormatCall
                        command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge where strPartNumber = @strPartNumber";
                    }
                    else
                    {
                        // This base update text is set first, and later version ranges overwrite
                        // it. It stays in force only when no range below matches, so below 1102
                        // the update keeps the base column set.
                        command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge where strPartNumber = @strPartNumber";

                        // For example, at 1120 the base text is assigned first and then replaced
                        // here by the same column set plus strBarCode2.
                        if (Common.DatabaseVersion >= 1102 && Common.DatabaseVersion < 1131)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2 where strPartNumber = @strPartNumber";
                        }

                        // This range adds bitVoucherEnabled, strVoucherCode and decDefSaleQty to
                        // the SET list, matching the three values the insert gains at 1131.
                        if (Common.DatabaseVersion >= 1131 && Common.DatabaseVersion < 1133)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty where strPartNumber = @strPartNumber";
                        }

                        // This range adds strExtendedDesc and the eight bit flags, the same nine
                        // columns the insert gains at 1133.
                        if (Common.DatabaseVersion >= 1133 && Common.DatabaseVersion < 1135)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ where strPartNumber = @strPartNumber";
                        }

                        // This range adds bitWebstoreItem, matching the insert from 1135.
                        if (Common.DatabaseVersion >= 1135 && Common.DatabaseVersion < 1142)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem where strPartNumber = @strPartNumber";
                        }

                        // One update range covers what the insert splits at 1173 and 1176.
                        // strRSTTerminalSync and intDecimalQuantity are never updated, so their
                        // Save-only parameters are never needed here.
                        if (Common.DatabaseVersion >= 1142 && Common.DatabaseVersion < 1200)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, strAcctSet = @strAcctSet, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, strBinLoc = @strBinLoc, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem, strDimProCode = @strDimProCode where strPartNumber = @strPartNumber";
                        }

                        // From 1200 strAcctSet and strBinLoc leave the update text too, matching
                        // the insert texts.
                        if (Common.DatabaseVersion >= 1200 && Common.DatabaseVersion < 1206)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem, strDimProCode = @strDimProCode,strBOMNotes = @strBOMNotes where strPartNumber = @strPartNumber";
                        }

                        // This range adds bitInvExtDescOnBRQ, matching the insert from 1206.
                        if (Common.DatabaseVersion >= 1206 && Common.DatabaseVersion < 1212)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem, strDimProCode = @strDimProCode,strBOMNotes = @strBOMNotes, bitInvExtDescOnBRQ = @bitInvExtDescOnBRQ where strPartNumber = @strPartNumber";
                        }

                        // This range spans 1212 to 1320, across all the insert ranges that append
                        // literal defaults. None of those literal columns appears in the SET list,
                        // so the text changes again only at 1320.
                        if (Common.DatabaseVersion >= 1212 && Common.DatabaseVersion < 1320)
                        {
// ReSharper disable once RedundantStringFormatCall
                            command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem, strDimProCode = @strDimProCode,strBOMNotes = @strBOMNotes, bitInvExtDescOnBRQ = @bitInvExtDescOnBRQ, decMass = @decMass, decVolumetricWeight = @decVolumetricWeight, strUnitOfMeasure = @strUnitOfMeasure, decW = @decW, decH = @decH, decD = @decD, decCube= @decCube, decFactor = @decFactor where strPartNumber = @strPartNumber";
                        }
                      // An update never touches the columns that the insert fills with literals or
                      // with Save-only parameters, so those columns keep their stored values.
                      if (Common.DatabaseVersion >= 1320)
                      {
                          // ReSharper disable once RedundantStringFormatCall
                          command.CommandText = @"update tblInv set strDesc = @strDesc, intType = @intType, strCategory = @strCategory, intExpAcct = @intExpAcct, decCostOnPO = @decCostOnPO, bitUseLPPOnPO = @bitUseLPPOnPO, intReorderQty = @intReorderQty, strBuyUnit = @strBuyUnit, strStockUnit = @strStockUnit, decBuyToStock = @decBuyToStock, bitAllowPriceChg = @bitAllowPriceChg, dteDateLastSale = @dteDateLastSale, dteLastPurchase = @dteLastPurchase, decLastPPUnit = @decLastPPUnit, dteLastUpdated = @dteLastUpdated, bitUseBOM = @bitUseBOM, intBOMQty = @intBOMQty, strAddInfo = @strAddInfo, bitInactive = @bitInactive, decSumAvail = @decSumAvail, decSumAlloc = @decSumAlloc, decSumOnHand = @decSumOnHand, decSumValue = @decSumValue, decSumOnOrder = @decSumOnOrder, decSumOpenQty = @decSumOpenQty, decSumOpenValue = @decSumOpenValue, decSumValYearStart = @decSumValYearStart, decSumQtyYearStart = @decSumQtyYearStart, decSumAmtSoldYTD = @decSumAmtSoldYTD, decSumAmtSoldLY = @decSumAmtSoldLY, decSumQtySoldYTD = @decSumQtySoldYTD, decSumQtySoldLY = @decSumQtySoldLY, decSumCOGSYTD = @decSumCOGSYTD, decSumCOGSLY = @decSumCOGSLY, intSumNumTransYTD = @intSumNumTransYTD, intSumNumTransLY = @intSumNumTransLY, bitAutoBuild = @bitAutoBuild, strField1 = @strField1, strField2 = @strField2, strField3 = @strField3, strField4 = @strField4, strField5 = @strField5, strField6 = @strField6, strBarCode = @strBarCode, decStandardCost = @decStandardCost, bitItemNumConvUsed = @bitItemNumConvUsed, strSellUnit = @strSellUnit, strSellStockUnit = @strSellStockUnit, decSellFromStock = @decSellFromStock, strItemSegment1 = @strItemSegment1, strItemSegment2 = @strItemSegment2, strItemSegment3 = @strItemSegment3, strItemSegment4 = @strItemSegment4, strInvNumConv = @strInvNumConv, bitInvSerialType = @bitInvSerialType, strInvSerialType = @strInvSerialType, decRepairCharge = @decRepairCharge, strBarCode2 = @strBarCode2, bitVoucherEnabled = @bitVoucherEnabled, strVoucherCode = @strVoucherCode, decDefSaleQty = @decDefSaleQty,  strExtendedDesc = @strExtendedDesc, bitInvExtDescOnSI = @bitInvExtDescOnSI, bitInvExtDescOnSO = @bitInvExtDescOnSO, bitInvExtDescOnSQ = @bitInvExtDescOnSQ, bitInvExtDescOnSFHQ = @bitInvExtDescOnSFHQ, bitInvExtDescOnCR = @bitInvExtDescOnCR, bitInvExtDescOnPI = @bitInvExtDescOnPI, bitInvExtDescOnPO = @bitInvExtDescOnPO, bitInvExtDescOnPQ = @bitInvExtDescOnPQ, bitWebstoreItem = @bitWebstoreItem, strDimProCode = @strDimProCode,strBOMNotes = @strBOMNotes, bitInvExtDescOnBRQ = @bitInvExtDescOnBRQ, decMass = @decMass, decVolumetricWeight = @decVolumetricWeight, strUnitOfMeasure = @strUnitOfMeasure, decW = @decW, decH = @decH, decD = @decD, decCube= @decCube, decFactor = @decFactor, strSubCategoryGroup = @strSubCategoryGroup where strPartNumber = @strPartNumber";
                      }
                    

                    }
                    #endregion
                }

                // Parameters are added here whichever text was chosen. The version and release
                // checks below must add every placeholder that the chosen text uses, or execution
                // fails on an undeclared variable.
                command.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number); 
                // AddWithValue infers the SQL type from the .NET value, so strings go as nvarchar.
                // A null Description would give a parameter with no value, which SqlClient rejects
                // when the command runs. An empty string is stored as an empty string.
                command.Parameters.AddWithValue("@strDesc", inventoryItem.Description);
                // The enum is cast to int, so the column holds the numeric value of the ItemTypes
                // member, not its name.
                command.Parameters.AddWithValue("@intType", (int)inventoryItem.Type);
                // A category that does not exist is stored as NULL, not as its name.
                if (!inventoryItem.Category.Exists)
                {
                    // This branch is reached only on Update. On Save the category was just looked
                    // up, and a missing one already threw.
                    command.Parameters.AddWithValue("@strCategory", DBNull.Value);
                }
                else
                {
                    // Only the category's Name is stored in tblInv. The rest of the Category
                    // object is not written.
                    command.Parameters.AddWithValue("@strCategory", inventoryItem.Category.Name);
                }

                // @strAcctSet is added only where the chosen text contains it: on Version_5, or on
                // Update_2 below schema 1200. An empty account set is stored as NULL.
                if(Common.Release == Release.Version_5)
                {
                    // Length is read without a null check, so AccountSet must not be null here. An
                    // empty value becomes NULL.
                    if(inventoryItem.AccountSet.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strAcctSet", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strAcctSet", inventoryItem.AccountSet);
                    }
                }
                else if(Common.Release == Release.Update_2 && Common.DatabaseVersion < 1200)
                {
                    // For example, an Update_2 database at 1150 binds the value here. At 1250
                    // neither branch runs, which matches texts that no longer name strAcctSet.
                    if(inventoryItem.AccountSet.Length == 0)
                    {
                        command.Parameters.AddWithValue("@strAcctSet", DBNull.Value);
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@strAcctSet", inventoryItem.AccountSet);
                    }
                }
                // From here through @decStandardCost the values are bound for every release and
                // version, because every insert and update text uses them.
                command.Parameters.AddWithValue("@intExpAcct", inventoryItem.ExpAccount);
                command.Parameters.AddWithValue("@decCostOnPO", inventoryItem.CostOnPO);
                command.Parameters.AddWithValue("@bitUseLPPOnPO", inventoryItem.UseLastPPOnPO);
                command.Parameters.AddWithValue("@intReorderQty", inventoryItem.ReorderQuantity);
                command.Parameters.AddWithValue("@strBuyUnit", inventoryItem.BuyUnit);
                command.Parameters.AddWithValue("@strStockUnit", inventoryItem.BuyStockUnit);
                command.Parameters.AddWithValue("@decBuyToStock", inventoryItem.BuyToStock);
                command.Parameters.AddWithValue("@bitAllowPriceChg", inventoryItem.AllowPriceChange);
                // AddWithValue maps a DateTime to SQL datetime, which starts in 1753. A default
                // DateTime, in year 1, would fall outside that range and make the statement fail.
                command.Parameters.AddWithValue("@dteDateLastSale", inventoryItem.LastSaleDate);
                command.Parameters.AddWithValue("@dteLastPurchase", inventoryItem.LastPurchasedDate);
                command.Parameters.AddWithValue("@decLastPPUnit", inventoryItem.LastPPPerUnit);
                // The stored timestamp comes from the item's Updated value, not from the clock, so
                // the caller decides what is written on both insert and update.
                command.Parameters.AddWithValue("@dteLastUpdated", inventoryItem.Updated);
                command.Parameters.AddWithValue("@bitUseBOM", inventoryItem.UseBOM);
                command.Parameters.AddWithValue("@intBOMQty", inventoryItem.BOMQuantity);
                command.Parameters.AddWithValue("@strAddInfo", inventoryItem.AdditionalInfo);
                command.Parameters.AddWithValue("@bitInactive", inventoryItem.InActive);
                // The summary totals are written straight from the item. On an update they
                // overwrite the stored totals with whatever the object holds, so a caller must
                // supply current values.
                command.Parameters.AddWithValue("@decSumAvail", inventoryItem.TotalAvailableQuantity);
                command.Parameters.AddWithValue("@decSumAlloc", inventoryItem.TotalAllocatedQuantity);
                command.Parameters.AddWithValue("@decSumOnHand", inventoryItem.TotalOnHandQuantity);
                command.Parameters.AddWithValue("@decSumValue", inventoryItem.TotalOnHandValue);
                command.Parameters.AddWithValue("@decSumOnOrder", inventoryItem.TotalOnPurchaseOrder);
                command.Parameters.AddWithValue("@decSumOpenQty", inventoryItem.TotalOpeningQuantity);
                command.Parameters.AddWithValue("@decSumOpenValue", inventoryItem.TotalOpeningValue);
                command.Parameters.AddWithValue("@decSumValYearStart", inventoryItem.ValueYearStart);
                command.Parameters.AddWithValue("@decSumQtyYearStart", inventoryItem.QuantityYearStart);
                // The sales and cost totals for both periods are also taken from the object as
                // given and are not recalculated here.
                command.Parameters.AddWithValue("@decSumAmtSoldYTD", inventoryItem.AmountSoldYTD);
                command.Parameters.AddWithValue("@decSumAmtSoldLY", inventoryItem.AmountSoldLY);
                command.Parameters.AddWithValue("@decSumQtySoldYTD", inventoryItem.QuantitySoldYTD);
                command.Parameters.AddWithValue("@decSumQtySoldLY", inventoryItem.QuantitySoldLY);
                command.Parameters.AddWithValue("@decSumCOGSYTD", inventoryItem.CostOfGoodsYTD);
                command.Parameters.AddWithValue("@decSumCOGSLY", inventoryItem.CostOfGoodsLY);
                command.Parameters.AddWithValue("@intSumNumTransYTD", inventoryItem.TransactionCountYTD);
                command.Parameters.AddWithValue("@intSumNumTransLY", inventoryItem.TransactionCountLY);
                // Bools such as this one are bound as bit, so true is stored as 1 and false as 0.
                command.Parameters.AddWithValue("@bitAutoBuild", inventoryItem.AutoBuild);
                // The six free-text fields are written as given. Unlike the number convention, an
                // empty string here stays an empty string rather than becoming NULL.
                command.Parameters.AddWithValue("@strField1", inventoryItem.Field01);
                command.Parameters.AddWithValue("@strField2", inventoryItem.Field02);
                command.Parameters.AddWithValue("@strField3", inventoryItem.Field03);
                command.Parameters.AddWithValue("@strField4", inventoryItem.Field04);
                command.Parameters.AddWithValue("@strField5", inventoryItem.Field05);
                command.Parameters.AddWithValue("@strField6", inventoryItem.Field06);
                command.Parameters.AddWithValue("@strBarCode", inventoryItem.BarCode);
                command.Parameters.AddWithValue("@decStandardCost", inventoryItem.StandardCost);

                // @strBinLoc follows the same rule as @strAcctSet, because both columns left
                // tblInv at 1200.
                if (Common.Release == Release.Version_5)
                {
                    // Version_5 always binds the bin, because its insert and update texts both
                    // carry strBinLoc.
                    command.Parameters.AddWithValue("@strBinLoc", inventoryItem.BinLocation);
                }
                else if(Common.Release == Release.Update_2 && Common.DatabaseVersion < 1200)
                {
                    // This is the same Update_2 below-1200 condition as the account set. For
                    // example, at 1199 the bin is bound here, and from 1200 the tblInvExt insert
                    // takes it instead.
                    command.Parameters.AddWithValue("@strBinLoc", inventoryItem.BinLocation);
                }

                // The remaining base values through @decRepairCharge are bound for every release,
                // matching the 60-value base text.
                command.Parameters.AddWithValue("@bitItemNumConvUsed", inventoryItem.UseItemNumberConvention);
                command.Parameters.AddWithValue("@strSellUnit", inventoryItem.SellUnit);
                command.Parameters.AddWithValue("@strSellStockUnit", inventoryItem.SellStockUnit);
                command.Parameters.AddWithValue("@decSellFromStock", inventoryItem.SellFromStock);
                command.Parameters.AddWithValue("@strItemSegment1", inventoryItem.ItemSegment1);
                command.Parameters.AddWithValue("@strItemSegment2", inventoryItem.ItemSegment2);
                command.Parameters.AddWithValue("@strItemSegment3", inventoryItem.ItemSegment3);
                command.Parameters.AddWithValue("@strItemSegment4", inventoryItem.ItemSegment4);
                // An empty number convention, serial type or voucher code is stored as NULL rather
                // than as an empty string.
                if (inventoryItem.ItemNumberConvention.Length == 0)
                {
                    // An empty number convention is stored as NULL, as the category and account
                    // set are. A non-empty convention is written as given.
                    command.Parameters.AddWithValue("@strInvNumConv", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strInvNumConv", inventoryItem.ItemNumberConvention);
                }
                // The serial flag and the serial type are bound separately. The flag is written as
                // given, and only the type follows the empty-to-NULL rule.
                command.Parameters.AddWithValue("@bitInvSerialType", inventoryItem.IsSerialType);
                // SerialType must not be null, because Length is read on it directly.
                if (inventoryItem.SerialType.Length == 0)
                {
                    command.Parameters.AddWithValue("@strInvSerialType", DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strInvSerialType", inventoryItem.SerialType);
                }
                // The repair charge is the last value common to every text. After it, values are
                // bound only for Update_2, by version.
                command.Parameters.AddWithValue("@decRepairCharge", inventoryItem.RepairCharge);

            // Each threshold in this block mirrors the version at which the insert and update
            // texts first use that placeholder. Changing one without the other breaks execution at
            // that version.
            if(Common.Release == Release.Update_2)
                {
                    // For example, DatabaseVersion 1134 binds @strBarCode2, the three voucher
                    // values and the nine extended-description values, which matches the 73-value
                    // insert chosen for 1133 to 1135.
                    if(Common.DatabaseVersion >= 1102)
                    {
                        command.Parameters.AddWithValue("@strBarCode2", inventoryItem.BarCode2);
                    }
                    if(Common.DatabaseVersion >= 1131)
                    {
                        // The enabled flag is written as given, while the code beside it follows
                        // the empty-to-NULL rule.
                        command.Parameters.AddWithValue("@bitVoucherEnabled", inventoryItem.VoucherCodeEnabled);
                        // VoucherCode must not be null, because Length is read on it directly.
                        if(inventoryItem.VoucherCode.Length == 0)
                        {
                            command.Parameters.AddWithValue("@strVoucherCode", DBNull.Value);
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@strVoucherCode", inventoryItem.VoucherCode);
                        }
                        // The default sales quantity is bound for both actions from 1131, because
                        // both texts use it from that version.
                        command.Parameters.AddWithValue("@decDefSaleQty", inventoryItem.DefaultSalesQuantity);
                    }
                    // These nine parameters match the nine values that the insert and update texts
                    // both gain at 1133.
                    if(Common.DatabaseVersion >= 1133)
                    {
// ReSharper disable once SpecifyACultureInStringConversionExplicitly
                        command.Parameters.AddWithValue("@strExtendedDesc", inventoryItem.ExtendedDesc);
                        command.Parameters.AddWithValue("@bitInvExtDescOnSI", inventoryItem.ExtDescOnSI);
                        command.Parameters.AddWithValue("@bitInvExtDescOnSO", inventoryItem.ExtDescOnSO);
                        command.Parameters.AddWithValue("@bitInvExtDescOnSQ", inventoryItem.ExtDescOnSQ);
                        command.Parameters.AddWithValue("@bitInvExtDescOnSFHQ", inventoryItem.ExtDescOnSFHQ);
                        command.Parameters.AddWithValue("@bitInvExtDescOnCR", inventoryItem.ExtDescOnCR);
// ReSharper disable once SpecifyACultureInStringConversionExplicitly
                        command.Parameters.AddWithValue("@bitInvExtDescOnPI", inventoryItem.ExtDescOnPI);
// ReSharper disable once SpecifyACultureInStringConversionExplicitly
                        command.Parameters.AddWithValue("@bitInvExtDescOnPO", inventoryItem.ExtDescOnPO);
                        command.Parameters.AddWithValue("@bitInvExtDescOnPQ", inventoryItem.ExtDescOnPQ);
                    }
                    // This threshold matches both the insert and the update, which reference
                    // @bitWebstoreItem from 1135.
                    if (Common.DatabaseVersion >= 1135)
                        {
                            command.Parameters.AddWithValue("@bitWebstoreItem", inventoryItem.WebstoreItem);
                        }
                    if (Common.DatabaseVersion >= 1142)
                    {
                            // This is bound for both actions, because the insert and the update
                            // both reference @strDimProCode from 1142.
                            command.Parameters.AddWithValue("@strDimProCode", inventoryItem.DimensionProfileCode);
                    }

                    // These two values are added only on Save, because no update text sets those
                    // columns. A new item starts with a single space and "2" in them.
                    if (action == Action.Save)
                    {
                        // The threshold matches the insert range that first contains
                        // @strRSTTerminalSync.
                        if (Common.DatabaseVersion >= 1173)
                        {
                            // The value is a one-character string holding a space, not an empty
                            // string.
                            command.Parameters.AddWithValue("@strRSTTerminalSync", " ");
                        }

                        // The threshold matches the insert range that first contains
                        // @intDecimalQuantity.
                        if (Common.DatabaseVersion >= 1176)
                        {
                            // AddWithValue sends "2" as text, and the server converts it to the
                            // target column's type during the insert.
                            command.Parameters.AddWithValue("@intDecimalQuantity", "2");
                        }
                    }

                    // BOM notes are bound for both actions from 1200, when both texts start to
                    // reference them.
                    if (Common.DatabaseVersion >= 1200)
                    {
                        command.Parameters.AddWithValue("@strBOMNotes", inventoryItem.BOMNotes);
                    }

                    // This is bound for both actions, matching both texts from 1206.
                    if (Common.DatabaseVersion >= 1206)
                    {
                        command.Parameters.AddWithValue("@bitInvExtDescOnBRQ", inventoryItem.InvExtDescOnBRQ);
                    }
                    // The eight measurement parameters are bound for both actions from 1212. They
                    // match the 85-value insert and the 1212 update text.
                    if (Common.DatabaseVersion >= 1212)
                    {
                        command.Parameters.AddWithValue("@decMass", inventoryItem.Mass);
                        command.Parameters.AddWithValue("@decVolumetricWeight", inventoryItem.VolumetricWeight);
                        command.Parameters.AddWithValue("@strUnitOfMeasure", inventoryItem.UnitOfMeasure);
                        command.Parameters.AddWithValue("@decW", inventoryItem.W);
                        command.Parameters.AddWithValue("@decH", inventoryItem.H);
                        command.Parameters.AddWithValue("@decD", inventoryItem.D);
                        command.Parameters.AddWithValue("@decCube", inventoryItem.Cube);
                        command.Parameters.AddWithValue("@decFactor", inventoryItem.Factor);
                    }
                    // The sub-category group is always written as NULL on both insert and update.
                    if (Common.DatabaseVersion >= 1320)
                    {
                        // DBNull.Value is used instead of null so that the parameter carries an
                        // SQL NULL. A plain null would count as a parameter that was never
                        // supplied.
                        command.Parameters.AddWithValue("@strSubCategoryGroup", DBNull.Value);
                    }
                }

                // For an update, zero affected rows means no row has this part number. In that
                // case the price, location and bin steps are skipped and the item is marked as not
                // existing.
                result = command.ExecuteNonQuery() > 0; 
                
                // Price, location and bin rows are written only after tblInv reported an affected
                // row for the new part. If the insert affected no rows, every one of these steps
                // is skipped.
                if (result && (action == Action.Save))
                {
                    // The command is built once the price-row text has been fixed by the version
                    // checks below.
                    SqlCommand insertPricelistCmd;
                    // The base price-row text is used only below 1220. From 1220 the ranges below
                    // prepend uidPriceBasedID and add literal defaults for newer columns, again in
                    // positional order.
                    string commandText = @"insert into tblInvPrice values (@strPartNumber, @strPricelist, @decSelling)";
                    // For example, at 1230 only this range matches, which gives four values with
                    // the key first.
                    if (Common.DatabaseVersion >= 1220 && Common.DatabaseVersion < 1261)
                    {
                        commandText = @"insert into tblInvPrice values (@uidPriceBasedID, @strPartNumber, @strPricelist, @decSelling)";
                    }

                    // At 1261 two literal zeros are appended, so a new price row holds zero in
                    // those two columns as well as its zero selling price.
                    if (Common.DatabaseVersion >= 1261 && Common.DatabaseVersion < 1323)
                    {
// ReSharper disable once RedundantStringFormatCall
                        commandText = @"insert into tblInvPrice values (@uidPriceBasedID, @strPartNumber, @strPricelist, @decSelling,0,0)";
                    }

                    // At 1323 four NULLs are appended, for ten values.
                    if (Common.DatabaseVersion >= 1323 && Common.DatabaseVersion < 1335)
                    {
// ReSharper disable once RedundantStringFormatCall
                        commandText = @"insert into tblInvPrice values (@uidPriceBasedID, @strPartNumber, @strPricelist, @decSelling,0,0,NULL,NULL,NULL,NULL)";
                    }

                    // At 1335 GetDate() is appended, so the row is stamped with the server's time.
                    if (Common.DatabaseVersion >= 1335 && Common.DatabaseVersion < 1337)
                    {
// ReSharper disable once RedundantStringFormatCall
                        commandText = @"insert into tblInvPrice values (@uidPriceBasedID, @strPartNumber, @strPricelist, @decSelling,0,0,NULL,NULL,NULL,NULL,GetDate())";
                    }
                    // This range is open-ended. It appends two NULLs, for 13 values, and is the
                    // text used for every DatabaseVersion from 1337.
                    if (Common.DatabaseVersion >= 1337)
                    {
// ReSharper disable once RedundantStringFormatCall
                        commandText = @"insert into tblInvPrice values (@uidPriceBasedID, @strPartNumber, @strPricelist, @decSelling,0,0,NULL,NULL,NULL,NULL,GetDate(),NULL,NULL)";
                    }

                    // One command is created for all price rows, attached to the same connection
                    // and transaction as the tblInv insert.
                    insertPricelistCmd =
                        new SqlCommand(
                            commandText,
                            connection, transaction);

                    // An empty tblPricelists leaves the list empty, so the loop does nothing and
                    // the new item gets no price rows.
                    foreach (KeyValuePair<String, String> pricelist in pricelists)
                    {
                        // One command is reused for every price list, so its parameters are
                        // cleared before each row.
                        insertPricelistCmd.Parameters.Clear();

                        // This uses the same 1220 boundary as the text choice, so the key is bound
                        // exactly when the text contains @uidPriceBasedID.
                        if (Common.DatabaseVersion >= 1220)
                        {
                            // The key read from tblPricelists is bound as a string.
                            insertPricelistCmd.Parameters.AddWithValue("@uidPriceBasedID", pricelist.Key);
                        }

                        insertPricelistCmd.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                        // The price-list name is stored beside the key. Below 1220 the name is the
                        // only link to the price list.
                        insertPricelistCmd.Parameters.AddWithValue("@strPricelist", pricelist.Value);
                        // Every price list starts with a selling price of 0 for the new item.
                        insertPricelistCmd.Parameters.AddWithValue("@decSelling", 0);
                        // Each price list costs one round trip, so three price lists give three
                        // inserts.
                        insertPricelistCmd.ExecuteNonQuery();
                    }

                    //add records in tblInvExt for each loc with default values
                    if (inventoryItem.Type == ItemTypes.ITEM)
                    {
                        // Per-location stock rows are created only for ITEM types, so service
                        // items get none. The base text is used outside Update_2 and below schema
                        // 1200.
                        SqlCommand command1 =
                            new SqlCommand(
                                "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint)",
                                connection, transaction);
                        // Only Update_2 replaces the base text with a wider one. Version_5 keeps
                        // the ten-value base text at any DatabaseVersion.
                        if (Common.Release == Release.Update_2)
                        {
                            // From 1200 each location row also carries the account set and bin
                            // that left tblInv.
                            if (Common.DatabaseVersion >= 1200 && Common.DatabaseVersion < 1253)
                            {
                                // This text has 12 values, adding @strAcctSet and @strBinLoc after
                                // the reorder point.
                                command1 =
                            new SqlCommand(
                                "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint,@strAcctSet,@strBinLoc)",
                                connection, transaction);
                            }
                            //Added two new fileds decOpenQty and decOpenValue for 12.5
                            if (Common.DatabaseVersion >= 1253 && Common.DatabaseVersion < 1293)
                            {
                                 // Two literal zeros are appended, for 14 values.
                                 command1 =
                            new SqlCommand(
// ReSharper disable once RedundantStringFormatCall
                                "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint,@strAcctSet,@strBinLoc, 0, 0)",
                                connection, transaction);
                            }

                            //Added default bit value
                            if (Common.DatabaseVersion >= 1293 && Common.DatabaseVersion < 1315)
                            {
                                // bitDefault is copied from the location's own default flag.
                                // ISNULL falls back to 0 when the location has no matching row.
                                const string sql = "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint,@strAcctSet,@strBinLoc, 0, 0, 0, ISNULL((SELECT tblInvLoc.bitDefault FROM tblInvLoc Where tblInvLoc.strLocName = @strLocation),0))";
                                // This text has 16 values. The subquery runs for each inserted row
                                // against the location name bound to @strLocation.
                                command1 =new SqlCommand(sql,connection, transaction);
                            }

                            if (Common.DatabaseVersion >= 1315 && Common.DatabaseVersion < 1335)
                            {
                                // Compared with the text above, 0.00 is appended, for 17 values.
                                const string sql = "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint, @strAcctSet, @strBinLoc, 0, 0, 0, ISNULL((SELECT tblInvLoc.bitDefault FROM tblInvLoc Where tblInvLoc.strLocName = @strLocation),0),0.00)";
                                // This replaces the command built earlier. Each range builds its
                                // own command, and the ranges do not overlap.
                                command1 = new SqlCommand(sql, connection, transaction);
                            }
                            if (Common.DatabaseVersion >= 1335)
                            {
                                // GETDATE() is appended, for 18 values, and this text serves every
                                // version from 1335.
                                const string sql = "insert into tblInvExt values (@strPartNumber, @strLocation, 0, 0, 0, 0, 0, 0, 0, @intReorderPoint, @strAcctSet, @strBinLoc, 0, 0, 0, ISNULL((SELECT tblInvLoc.bitDefault FROM tblInvLoc Where tblInvLoc.strLocName = @strLocation),0),0.00,GETDATE())";
                                // This is the last possible assignment, so the loop below uses
                                // whichever command the version selected.
                                command1 = new SqlCommand(sql, connection, transaction);
                            }
                        }

                        // Every location read at the start gets one row with zero quantities and a
                        // reorder point of 0, whether or not it appears in
                        // inventoryItem.Locations.
                        foreach (var location in locations)
                        {
                            // Each pass clears the parameters and binds a fresh set for one
                            // location, so one command inserts a row per location.
                            command1.Parameters.Clear();
                            // Every row is keyed by the new part number and the location name read
                            // at the start of Save.
                            command1.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                            command1.Parameters.AddWithValue("@strLocation", location);
                            command1.Parameters.AddWithValue("@intReorderPoint", 0);

                            // @strAcctSet and @strBinLoc are added only where the chosen text
                            // contains them. The bin starts empty and is filled in by the
                            // per-location update below.
                            if(Common.Release == Release.Update_2 && Common.DatabaseVersion >= 1200)
                            {
                                // AccountSet here is the value the account-set query chose at the
                                // start of Save, so every location row starts with that default.
                                // The per-location update below may replace it for locations
                                // listed on the item.
                                if(inventoryItem.AccountSet.Length == 0)
                                {
                                    command1.Parameters.AddWithValue("@strAcctSet", DBNull.Value);
                                }
                                else
                                {
                                    command1.Parameters.AddWithValue("@strAcctSet", inventoryItem.AccountSet);
                                }
                                command1.Parameters.AddWithValue("@strBinLoc", "");
                            }
                            // For example, three locations in tblInvLoc give three inserts for the
                            // part, each with the same zeroed stock fields.
                            command1.ExecuteNonQuery();
                        }

                        // The default-location checks run after the stock rows are inserted. A
                        // throw here leaves those inserts pending in the transaction for the
                        // caller to roll back.
                        if (Common.DatabaseVersion >= 1335)
                        {
                            // At most one location may be the default. Two or more are rejected
                            // before any default flag is changed.
                            if (inventoryItem.Locations.Count(x => x.IsDefaultLocation) >= 2)
                            {
                                // For example, locations A and B both flagged as default count as
                                // 2 and throw, while one flagged location or none passes.
                                throw new InvalidUserOperationException("You cannot set Default to Multiple Locations for PartNumber (" +
                                                                        inventoryItem.Number + ").");
                            }
                            // This block sits inside the ITEM check, so on Save a service item's
                            // Locations are neither validated nor applied. An empty Locations list
                            // also skips everything here.
                            foreach (InvLoc invLoc in inventoryItem.Locations)
                            {
                                // At most one bin per location may be the default.
                                if (invLoc.Bins.Count(x => x.IsDefaultBin) >= 2)
                                {
                                    // This check runs per location inside the loop. A later
                                    // location with two default bins can therefore throw after
                                    // earlier locations' rows were already updated in the
                                    // transaction.
                                    throw new InvalidUserOperationException("You cannot set Default to Multiple Bins for PartNumber(" +
                                                                            inventoryItem.Number + ") and Location(" +
                                                                            invLoc.LocationName + ").");
                                }
                                // A new command is built for each listed location, and the name is
                                // checked against tblInvLoc, not against the rows just inserted.
                                command1 = new SqlCommand("Select Count(*) from tblInvLoc Where strLocName= @strLocName", connection,
                                    transaction);
                                {
                                    command1.Parameters.Clear();
                                    command1.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                    // Count(*) of 0 means the location name is unknown. The same
                                    // test on the account set requires it to be active and of the
                                    // item's service type.
                                    if (Convert.ToInt64(command1.ExecuteScalar()) <= 0)
                                    {
                                        // An unknown location name stops the whole save with this
                                        // message, leaving the earlier inserts for the caller to
                                        // roll back.
                                        throw new InvalidUserOperationException("Please enter valid Location(" +
                                                                                invLoc.LocationName + ").");
                                    }
                                    // The account set checked here belongs to the location, not
                                    // the item default chosen at the start of Save.
                                    SqlCommand command2 = new SqlCommand("select Count(strAcctSet) from tblAccountSets where blnInactive = 0 and blnService = @blnService and strAcctSet = @strAcctSet",
                                        connection, transaction);
                                    {
                                        command2.Parameters.AddWithValue("@blnService", inventoryItem.Type == ItemTypes.SERVICE);
                                        // Because this count must be positive, the empty-to-NULL
                                        // branch below is reached for an empty value only if
                                        // tblAccountSets holds an active row with that empty code.
                                        command2.Parameters.AddWithValue("@strAcctSet", invLoc.AccountSet);
                                        if (Convert.ToInt64(command2.ExecuteScalar()) <= 0)
                                        {
                                            throw new InvalidUserOperationException("Please enter valid Account Set(" +
                                                                                    invLoc.AccountSet + ").");
                                        }
                                        // A location that is not the default skips the clear. Its
                                        // update then writes 0 only to its own row and leaves
                                        // another location's default in place.
                                        if (invLoc.IsDefaultLocation)
                                        {
                                            // Clearing bitDefault on every location row first
                                            // leaves at most one default location for the part
                                            // once this location's row is updated.
                                            command1 = new SqlCommand("Update tblInvExt Set bitDefault= 0 Where strPartNumber= @strPartNumber",
                                                connection, transaction);
                                            {
                                                command1.Parameters.Clear();
                                                command1.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                                // The clear touches every tblInvExt row of the part,
                                                // including rows inserted moments earlier in this
                                                // call.
                                                command1.ExecuteNonQuery();
                                            }
                                        }
                                        //Update tblInvExt
                                        command1 =
                                            new SqlCommand(
                                                "Update tblInvExt Set strAcctSet = @strAcctSet, bitDefault= @bitDefault, strBinLoc= @strBinLoc Where strPartNumber= @strPartNumber and strLocName = @strLocName",
                                                connection,
                                                transaction);
                                        {
                                            command1.Parameters.Clear();
                                            command1.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                            // The location passed the tblInvLoc check, and Save
                                            // inserted a row for every tblInvLoc location, so this
                                            // update matches the row just inserted.
                                            command1.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                            // The update's parameters are bound only for Update_2.
                                            if (Common.Release == Release.Update_2)
                                            {
                                                // An empty location account set is stored as NULL. A
                                                // non-empty one replaces the default written when
                                                // the row was inserted.
                                                if (invLoc.AccountSet.Length == 0)
                                                {
                                                    command1.Parameters.AddWithValue("@strAcctSet", DBNull.Value);
                                                }
                                                else
                                                {
                                                    command1.Parameters.AddWithValue("@strAcctSet", invLoc.AccountSet);
                                                }
                                                // For example, bins X (default) and Y give X's code.
                                                // A location with no default bin stores an empty
                                                // string.
                                                if (invLoc.Bins.Any(x => x.IsDefaultBin))
                                                {
                                                    // FirstOrDefault cannot return null here, because
                                                    // Any has just confirmed that a default bin exists.
                                                    // The location row stores that bin's code, or an
                                                    // empty string when there is none.
                                                    command1.Parameters.AddWithValue("@strBinLoc",
                                                        invLoc.Bins.FirstOrDefault(x => x.IsDefaultBin).BinCode);
                                                }
                                                else
                                                {
                                                    command1.Parameters.AddWithValue("@strBinLoc", "");
                                                }
                                                // The location's own flag is written, so after the
                                                // clear above only the flagged location ends with 1.
                                                command1.Parameters.AddWithValue("@bitDefault", invLoc.IsDefaultLocation);
                                            }
                                            command1.ExecuteNonQuery();

                                            // Each listed bin gets a tblInvExtBin row. An empty
                                            // Bins list adds none.
                                            foreach (InvBin invBin in invLoc.Bins)
                                            {
                                                // This repeats the 1335 condition of the enclosing
                                                // block, so it is true whenever the loop runs.
                                                if (Common.DatabaseVersion >= 1335)
                                                {
                                                    // Clearing every bin's default for this part and
                                                    // location before writing a default bin keeps a
                                                    // single default bin per location.
                                                    if (invBin.IsDefaultBin == true)
                                                    {
                                                        //Update
                                                        command1 =
                                                            new SqlCommand(
                                                                "Update tblInvExtBin Set bitDefault= 0 Where strPartNumber= @strPartNumber and  strLocName = @strLocName",
                                                                connection, transaction);
                                                        command1.Parameters.Clear();
                                                        command1.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                                        command1.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                                        // For a new part this clears only bin rows inserted
                                                        // earlier in this same loop for the location.
                                                        command1.ExecuteNonQuery();
                                                    }
                                                    // The bin's id is looked up by location and bin
                                                    // code, because tblInvExtBin stores the id and not
                                                    // the code.
                                                    SqlCommand command3 =
                                                        new SqlCommand(
                                                            "Select top 1 lngID from tblInvLocBin Where strLocName = @strLocName and strBinCode = @strBinCode",
                                                            connection, transaction);
                                                    command3.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                                    command3.Parameters.AddWithValue("@strBinCode", invBin.BinCode);
                                                    // ExecuteScalar returns null when the bin code is
                                                    // not in the location, and Convert.ToInt64 turns
                                                    // that into 0. The check therefore treats an unknown
                                                    // bin and a zero id alike.
                                                    long lngBinId = Convert.ToInt64(command3.ExecuteScalar());
                                                    // The test rejects a missing bin, which
                                                    // Convert.ToInt64 turns into 0, and any stored id
                                                    // that is zero or negative.
                                                    if (lngBinId <= 0)
                                                    {
                                                        // Unlike the other checks, this one throws a plain
                                                        // Exception rather than
                                                        // InvalidUserOperationException.
                                                        throw new Exception("Bin code(" + invBin.BinCode + ") does not found in Location(" + invLoc.LocationName + ").");
                                                    }
                                                    // From 1417, tblInvExtBin also takes the open
                                                    // quantity and open value, both seeded as 0. A new
                                                    // bin row always starts with zero stock and is
                                                    // marked allowed.
                                                    if (Common.DatabaseVersion < 1417)
                                                    {
                                                        // Unlike the tblInv inserts, this statement names
                                                        // its columns, so it does not depend on the table's
                                                        // column order.
                                                        command3 =
                                                     new SqlCommand(
                                                         "Insert Into tblInvExtBin(strPartNumber,strLocName,lngBinID,decAvail,decAlloc,decOnHand,decMaximumQty,bitAllowed,bitDefault,dteRowUpdated) Values(@strPartNumber,@strLocName,@lngBinID,@decAvail,@decAlloc,@decOnHand,@decMaximumQty,@bitAllowed,@bitDefault,GetDate())",
                                                         connection, transaction);
                                                        command3.Parameters.Clear();
                                                        command3.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                                        command3.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                                        // The id is a long, so AddWithValue binds it as
                                                        // bigint.
                                                        command3.Parameters.AddWithValue("@lngBinID", lngBinId);
                                                        // The zero quantities are doubles, so they are bound
                                                        // as float and converted by the server on insert.
                                                        command3.Parameters.AddWithValue("@decAvail", 0d);
                                                        command3.Parameters.AddWithValue("@decAlloc", 0d);
                                                        command3.Parameters.AddWithValue("@decOnHand", 0d);
                                                        command3.Parameters.AddWithValue("@decMaximumQty", 0d);
                                                        // bitAllowed is bound as int 1 and stored as 1 for
                                                        // every new bin row.
                                                        command3.Parameters.AddWithValue("@bitAllowed", 1);
                                                        // After the clear above, only the bin flagged as
                                                        // default ends with 1.
                                                        command3.Parameters.AddWithValue("@bitDefault", invBin.IsDefaultBin);
                                                        command3.ExecuteNonQuery();
                                                    }
                                                    // This range and the one below 1417 are
                                                    // complementary, so exactly one insert runs for each
                                                    // bin.
                                                    if (Common.DatabaseVersion >= 1417)
                                                    {
                                                        command3 =
                                                            new SqlCommand(
                                                                "Insert Into tblInvExtBin(strPartNumber,strLocName,lngBinID,decAvail,decAlloc,decOnHand,decMaximumQty,bitAllowed,bitDefault,dteRowUpdated,decOpenQty,decOpenValue) Values(@strPartNumber,@strLocName,@lngBinID,@decAvail,@decAlloc,@decOnHand,@decMaximumQty,@bitAllowed,@bitDefault,GetDate(),@decOpenQty,@decOpenValue)",
                                                                connection, transaction);
                                                        command3.Parameters.Clear();
                                                        command3.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                                        command3.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                                        command3.Parameters.AddWithValue("@lngBinID", lngBinId);
                                                        command3.Parameters.AddWithValue("@decAvail", 0d);
                                                        command3.Parameters.AddWithValue("@decAlloc", 0d);
                                                        command3.Parameters.AddWithValue("@decOnHand", 0d);
                                                        command3.Parameters.AddWithValue("@decMaximumQty", 0d);
                                                        command3.Parameters.AddWithValue("@bitAllowed", 1);
                                                        command3.Parameters.AddWithValue("@bitDefault", invBin.IsDefaultBin);
                                                        // The two extra columns from 1417 both start at
                                                        // zero.
                                                        command3.Parameters.AddWithValue("@decOpenQty", 0d);
                                                        command3.Parameters.AddWithValue("@decOpenValue", 0d);
                                                        command3.ExecuteNonQuery();
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                else if(result && action == Action.Update )
                {
                    // The update path repeats the Save validations and default handling. It works
                    // only on the item's listed locations and does not create tblInvExt rows.
                    if (Common.DatabaseVersion >= 1335)
                    {
                        // Below 1335 nothing here runs, so an update then changes only the tblInv
                        // row. Unlike Save, these checks apply to service items too, because no
                        // type test surrounds them.
                        if (inventoryItem.Locations.Count(x => x.IsDefaultLocation) >= 2)
                        {
                            throw new InvalidUserOperationException("You cannot set Default to Multiple Locations for PartNumber (" +
                                                                    inventoryItem.Number + ").");
                        }
                        // An empty Locations list leaves every tblInvExt and tblInvExtBin row of
                        // the part unchanged.
                        foreach (InvLoc invLoc in inventoryItem.Locations)
                        {
                            // This is checked per location, so a later location can throw after
                            // earlier locations were updated in the transaction.
                            if (invLoc.Bins.Count(x => x.IsDefaultBin) >= 2)
                            {
                                throw new InvalidUserOperationException("You cannot set Default to Multiple Bins for PartNumber (" +
                                                                        inventoryItem.Number + ") and Location(" +
                                                                        invLoc.LocationName + ").");
                            }
                            // command4 is replaced by a new command at each step in this loop, and
                            // the old one is dropped.
                            SqlCommand command4 = new SqlCommand("Select Count(*) from tblInvLoc Where strLocName= @strLocName",
                                connection, transaction);
                            command4.Parameters.Clear();
                            command4.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                            // An unknown location name stops the update with the same message used
                            // on Save.
                            if (Convert.ToInt64(command4.ExecuteScalar()) <= 0)
                            {
                                throw new InvalidUserOperationException("Please enter valid Location(" + invLoc.LocationName +
                                                                        ").");
                            }
                            command4 =
                                new SqlCommand(
                                    "select Count(strAcctSet) from tblAccountSets where blnInactive = 0 and blnService = @blnService and strAcctSet = @strAcctSet",
                                    connection, transaction);
                            // This is the same service flag as on Save, so an item's type decides
                            // which account sets are acceptable.
                            command4.Parameters.AddWithValue("@blnService",
                                inventoryItem.Type == ItemTypes.SERVICE);
                            // The location's own account set is checked, not the item's.
                            command4.Parameters.AddWithValue("@strAcctSet", invLoc.AccountSet);
                            if (Convert.ToInt64(command4.ExecuteScalar()) <= 0)
                            {
                                throw new InvalidUserOperationException("Please enter valid Account Set(" + invLoc.AccountSet +
                                                                        ").");
                            }
                            // A location that is not the default skips the clear and writes 0 only
                            // to its own row.
                            if (invLoc.IsDefaultLocation)
                            {
                                // This clears the default on every location row of the part,
                                // including locations not listed on the item.
                                command4 = new SqlCommand(
                                    "Update tblInvExt Set bitDefault= 0 Where strPartNumber= @strPartNumber", connection,
                                    transaction);
                                command4.Parameters.Clear();
                                command4.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                command4.ExecuteNonQuery();
                            }
                            //Update tblInvExt
                            command4 =
                                new SqlCommand(
                                    "Update tblInvExt Set strAcctSet = @strAcctSet, bitDefault= @bitDefault, strBinLoc= @strBinLoc Where strPartNumber= @strPartNumber and strLocName = @strLocName",
                                    connection, transaction);
                            // The update matches an existing row by part and location. Its
                            // affected count is not read, so a location without a row for this
                            // part passes through unchanged.
                            command4.Parameters.Clear();
                            command4.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                            command4.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                            if (Common.Release == Release.Update_2)
                            {
                                // An empty location account set is stored as NULL.
                                if (invLoc.AccountSet.Length == 0)
                                {
                                    command4.Parameters.AddWithValue("@strAcctSet", DBNull.Value);
                                }
                                else
                                {
                                    command4.Parameters.AddWithValue("@strAcctSet", invLoc.AccountSet);
                                }
                                if (invLoc.Bins.Any(x => x.IsDefaultBin))
                                {
                                    // FirstOrDefault follows an Any that found a default bin, so
                                    // it returns a bin here and its code is stored.
                                    command4.Parameters.AddWithValue("@strBinLoc",
                                        invLoc.Bins.FirstOrDefault(x => x.IsDefaultBin).BinCode);
                                }
                                else
                                {
                                    // With no default bin, the location row's bin is set to an
                                    // empty string, which replaces any earlier value.
                                    command4.Parameters.AddWithValue("@strBinLoc", "");
                                }
                                // After the optional clear above, only a location flagged as
                                // default stores 1.
                                command4.Parameters.AddWithValue("@bitDefault", invLoc.IsDefaultLocation);
                            }
                            command4.ExecuteNonQuery();

                            // Each listed bin is updated or inserted. Bins that are not listed
                            // keep their rows untouched.
                            foreach (InvBin invBin in invLoc.Bins)
                            {
                                // This repeats the enclosing 1335 condition, so it holds whenever
                                // the loop runs.
                                if (Common.DatabaseVersion >= 1335)
                                {
                                    if (invBin.IsDefaultBin == true)
                                    {
                                        command4 =
                                            new SqlCommand(
                                                "Update tblInvExtBin Set bitDefault= 0 Where strPartNumber= @strPartNumber and  strLocName = @strLocName",
                                                connection, transaction);
                                        command4.Parameters.Clear();
                                        command4.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                        command4.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                        // The clear covers every bin row of the part at this
                                        // location, including bins not listed on the item.
                                        command4.ExecuteNonQuery();
                                    }
                                    // The bin id is looked up by location and code, just as on
                                    // Save.
                                    SqlCommand command3 =
                                        new SqlCommand(
                                            "Select top 1 lngID from tblInvLocBin Where strLocName = @strLocName and strBinCode = @strBinCode",
                                            connection, transaction);
                                    command3.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                    command3.Parameters.AddWithValue("@strBinCode", invBin.BinCode);
                                    // ExecuteScalar returns null for an unknown code, and
                                    // Convert.ToInt64 turns that into 0, which the next test
                                    // rejects.
                                    long lngBinId = Convert.ToInt64(command3.ExecuteScalar());
                                    if (lngBinId <= 0)
                                    {
                                        // This is a plain Exception, as on Save, not
                                        // InvalidUserOperationException.
                                        throw new Exception("Bin code(" + invBin.BinCode + ") does not found in Location(" +
                                                            invLoc.LocationName + ").");
                                    }
                                    // This lookup decides whether a bin row for this part already
                                    // exists. If it does, only its default flag and timestamp
                                    // change, which keeps its quantities. Otherwise a zeroed row
                                    // is inserted.
                                    SqlCommand command5 =
                                        new SqlCommand(
                                            "Select top 1 lngBinId from tblInvExtBin Where strLocName = @strLocName and strPartNumber = @strPartNumber and lngBinId = @lngBinID ",
                                            connection, transaction);
                                    // The existence lookup filters on part, location and bin id
                                    // together.
                                    command5.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                    command5.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                    command5.Parameters.AddWithValue("@lngBinID", lngBinId);

                                    // When no row matches, ExecuteScalar returns null and
                                    // Convert.ToInt64 gives 0, which sends the flow to the insert
                                    // branch.
                                    if (Convert.ToInt64(command5.ExecuteScalar()) > 0)
                                    {
                                        SqlCommand command6;
                                        // GetDate stamps the row with the server's time.
                                        command6 = new SqlCommand("Update tblInvExtBin SET bitDefault = @bitDefault , dteRowUpdated=Getdate() where strLocName = @strLocName and strPartNumber = @strPartNumber and lngBinId = @lngBinID",
                                            connection, transaction);
                                        command6.Parameters.Clear();
                                        command6.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                        command6.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                        command6.Parameters.AddWithValue("@lngBinID", lngBinId);
                                        // A bin that is not flagged is written 0 here, which can
                                        // remove an earlier default from that bin's row.
                                        command6.Parameters.AddWithValue("@bitDefault", invBin.IsDefaultBin);
                                        command6.ExecuteNonQuery();
                                    }
                                    else //Insert
                                    {
                                        // The column lists differ at 1417 in the same way as on
                                        // the Save path.
                                        if (Common.DatabaseVersion < 1417)
                                        {
                                            // This uses the same ten-column list as Save below
                                            // 1417, so a newly listed bin starts with zero stock.
                                            SqlCommand command7 =
                                    new SqlCommand(
                                        "Insert Into tblInvExtBin(strPartNumber,strLocName,lngBinID,decAvail,decAlloc,decOnHand,decMaximumQty,bitAllowed,bitDefault,dteRowUpdated) Values(@strPartNumber,@strLocName,@lngBinID,@decAvail,@decAlloc,@decOnHand,@decMaximumQty,@bitAllowed,@bitDefault,GetDate())",
                                        connection, transaction);
                                            command7.Parameters.Clear();
                                            command7.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                            command7.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                            command7.Parameters.AddWithValue("@lngBinID", lngBinId);
                                            command7.Parameters.AddWithValue("@decAvail", 0d);
                                            command7.Parameters.AddWithValue("@decAlloc", 0d);
                                            command7.Parameters.AddWithValue("@decOnHand", 0d);
                                            command7.Parameters.AddWithValue("@decMaximumQty", 0d);
                                            command7.Parameters.AddWithValue("@bitAllowed", 1);
                                            command7.Parameters.AddWithValue("@bitDefault", invBin.IsDefaultBin);
                                            command7.ExecuteNonQuery();
                                        }
                                        // This range and the one below 1417 are complementary, so
                                        // exactly one insert runs.
                                        if (Common.DatabaseVersion >= 1417)
                                        {
                                            SqlCommand command7 =
                                    new SqlCommand(
                                        "Insert Into tblInvExtBin(strPartNumber,strLocName,lngBinID,decAvail,decAlloc,decOnHand,decMaximumQty,bitAllowed,bitDefault,dteRowUpdated,decOpenQty,decOpenValue) Values(@strPartNumber,@strLocName,@lngBinID,@decAvail,@decAlloc,@decOnHand,@decMaximumQty,@bitAllowed,@bitDefault,GetDate(),@decOpenQty,@decOpenValue)",
                                        connection, transaction);
                                            command7.Parameters.Clear();
                                            command7.Parameters.AddWithValue("@strPartNumber", inventoryItem.Number);
                                            command7.Parameters.AddWithValue("@strLocName", invLoc.LocationName);
                                            command7.Parameters.AddWithValue("@lngBinID", lngBinId);
                                            command7.Parameters.AddWithValue("@decAvail", 0d);
                                            command7.Parameters.AddWithValue("@decAlloc", 0d);
                                            command7.Parameters.AddWithValue("@decOnHand", 0d);
                                            command7.Parameters.AddWithValue("@decMaximumQty", 0d);
                                            command7.Parameters.AddWithValue("@bitAllowed", 1);
                                            command7.Parameters.AddWithValue("@bitDefault", invBin.IsDefaultBin);
                                            command7.Parameters.AddWithValue("@decOpenQty", 0d);
                                            command7.Parameters.AddWithValue("@decOpenValue", 0d);
                                            command7.ExecuteNonQuery();
                                        }
                                    }
                                }
                            }
                        }
                    }

                }
                // Exists mirrors whether the tblInv statement affected a row, so a failed update
                // marks the item as not existing.
                inventoryItem.Exists = result;
                // The return value always equals the Exists value just set.
                functionReturnValue = result;
            }
            catch (Exception ex)
            {
                // The out parameter gets the same instance that was passed in before the exception
                // leaves the method.
                newInventoryItem = inventoryItem;
                functionReturnValue = false;
                // The exception goes back to the caller, who owns the transaction and decides
                // whether to roll back.
                throw ex;
            }

            // The out item is the same instance that was passed in, carrying the account set,
            // category and Exists values set above.
            newInventoryItem = inventoryItem;
            // This is the only normal exit. It returns the tblInv outcome after all follow-on
            // steps have finished.
            return functionReturnValue;
        }
    }
}

using System;
using System.Data.SqlClient;
using NorreLio.Classes;
using Xunit;

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// Inventory adjustments, transfers and stock picks behind the licence gate, on stock items P1
    /// and P2 kept at the locations MAIN and SHOP.
    /// </summary>
    public class InventoryDocumentsTests
    {
        private static readonly string Today = DateTime.Today.ToString("yyyy-MM-dd");

        private static TestCompany NewCompany()
        {
            TestCompany company = new TestCompany();
            company.Execute("insert into tblInvCat (strCategory, strDesc, bitInactive, decMinMarginPerc, bitUseMinMarginPerc, intMinMarginAction) values ('GEN', 'General', 0, 0, 0, 0)");
            company.Execute("insert into tblInvLoc (strLocName, strDesc, bitDefault, intType, bitCustSales, bitCustReturn, bitVendReceive, bitVendReturn) values ('SHOP', 'Shop', 0, 0, 1, 1, 1, 1)");
            foreach (string number in new[] { "P1", "P2" })
            {
                InventoryItem item = new InventoryItem(number) { Description = "Part " + number, Type = ItemTypes.ITEM, BuyUnit = "EA", BuyStockUnit = "EA", SellUnit = "EA", SellStockUnit = "EA", BuyToStock = 1, SellFromStock = 1, ExpAccount = "5000" };
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;
                InventoryItem saved;
                Assert.True(InventoryItems.Save(Action.Insert, item, ref connection, ref transaction, out saved));
            }
            company.Open();
            return company;
        }

        private static string Adjustment(string docNo, string lines)
        {
            return "<inventoryAdjustment><docNumber>" + docNo + "</docNumber><journalDate>" + Today + "</journalDate><location>MAIN</location><comment>Count " + docNo + "</comment><lines>" + lines + "</lines></inventoryAdjustment>";
        }

        private static string Line(int lineNo, string part, string quantity, string extra = "")
        {
            return "<line><lineNo>" + lineNo + "</lineNo><partNumber>" + part + "</partNumber><quantity>" + quantity + "</quantity>" + extra + "</line>";
        }

        private static object[] Args(string root, string xml, params object[] middle)
        {
            object[] args = new object[middle.Length + 2];
            args[0] = Common.ReplaceUnwantedCharacters("<" + root + ">" + xml + "</" + root + ">");
            middle.CopyTo(args, 1);
            return args;
        }

        private static void Adjust(TestCompany company, string xml, int count)
        {
            DocumentJob.RunAll(DocumentJob.Open(company), "MapInventoryAdjustments", Args("inventoryAdjustments", xml), "ProcessInventoryAdjustment", count);
        }

        private static string AdjustmentError(TestCompany company, string xml)
        {
            return DocumentJob.Error(DocumentJob.Open(company), "MapInventoryAdjustments", Args("inventoryAdjustments", xml), "ProcessInventoryAdjustment");
        }

        private static string Transfer(string docNo, string from, string to, string quantity)
        {
            return "<inventoryTransfer><docNumber>" + docNo + "</docNumber><journalDate>" + Today + "</journalDate><fromLocation>" + from + "</fromLocation><toLocation>" + to + "</toLocation><comment>Move</comment><lines>" + Line(1, "P1", quantity) + "</lines></inventoryTransfer>";
        }

        private static string StockPick(string orderNo, int lineNo, string part, string picked)
        {
            return "<document><docno>" + orderNo + "</docno><docdate>" + Today + "</docdate><lines><line><lineno>" + lineNo + "</lineno><partnumber>" + part + "</partnumber><unitofmeasure>EA</unitofmeasure><picked>" + picked + "</picked></line></lines></document>";
        }

        private static decimal OnHand(TestCompany company, string part, string location)
        {
            return DocumentJob.Decimal(company, "select decOnHand from tblInvExt where strPartNumber = @p0 and strLocName = @p1", part, location);
        }

        private static decimal Value(TestCompany company, string part, string location)
        {
            return DocumentJob.Decimal(company, "select decValue from tblInvExt where strPartNumber = @p0 and strLocName = @p1", part, location);
        }

        [Fact]
        public void InventoryAdjustmentsMoveStockAndLedger()
        {
            using (TestCompany company = NewCompany())
            {
                Adjust(company, Adjustment("ADJ-1", Line(1, "P1", "10", "<unitCost>5</unitCost>") + Line(2, "P2", "4", "<unitCost>2.50</unitCost>")) + Adjustment("ADJ-2", Line(1, "P1", "-3")), 2);

                Assert.Equal(7m, OnHand(company, "P1", "MAIN"));
                Assert.Equal(35m, Value(company, "P1", "MAIN"));
                Assert.Equal(4m, OnHand(company, "P2", "MAIN"));
                Assert.Equal(2m, DocumentJob.Decimal(company, "select count(*) from tblInvAdjDoc"));
                Assert.Equal(-15m, DocumentJob.Decimal(company, "select decAmount from tblInvAdjDocDT where strAdjDocID = 'ADJ-2'"));
                Assert.Equal(60m, DocumentJob.Decimal(company, "select decTotal from tblInvAdjDoc where strAdjDocID = 'ADJ-1'"));
                // Stock value against the linked adjustment account.
                Assert.Equal(45m, DocumentJob.Net(company, "ADJ-%", 1200));
                Assert.Equal(-45m, DocumentJob.Net(company, "ADJ-%", 5300));
            }
        }

        [Fact]
        public void InventoryTransfersMoveStockBetweenLocations()
        {
            using (TestCompany company = NewCompany())
            {
                Adjust(company, Adjustment("ADJ-1", Line(1, "P1", "10", "<unitCost>5</unitCost>")), 1);
                DocumentJob.RunAll(DocumentJob.Open(company), "MapInventoryTransfers", Args("inventoryTransfers", Transfer("TRF-1", "MAIN", "SHOP", "4") + Transfer("TRF-2", "MAIN", "SHOP", "2")), "ProcessInventoryTransfer", 2);

                Assert.Equal(4m, OnHand(company, "P1", "MAIN"));
                Assert.Equal(20m, Value(company, "P1", "MAIN"));
                Assert.Equal(6m, OnHand(company, "P1", "SHOP"));
                Assert.Equal(30m, Value(company, "P1", "SHOP"));
                Assert.Equal(2m, DocumentJob.Decimal(company, "select count(*) from tblInvTrfDoc"));
                Assert.Equal(20m, DocumentJob.Decimal(company, "select decAmount from tblInvTrfDocDT where strTrfDocID = 'TRF-1'"));
                Assert.Equal(0m, DocumentJob.Net(company, "TRF-%", 1200));
            }
        }

        [Fact]
        public void StockPickRecordsPickedQuantitiesOnTheOrder()
        {
            using (TestCompany company = NewCompany())
            {
                Adjust(company, Adjustment("ADJ-1", Line(1, "P1", "10", "<unitCost>5</unitCost>")), 1);
                foreach (string order in new[] { "SO-1", "SO-2" })
                {
                    company.Execute("insert into tblOrderDoc (strOrdDocID, intDocType, bitCleared, strCustName, dteJournalDate) values (@p0, 1, 0, 'C100', @p1)", order, DateTime.Today);
                    company.Execute("insert into tblOrderDocDT (strOrdDocID, intLineNo, strPartNumber, strLocation, decQty, decQtyRemaining) values (@p0, 1, 'P1', 'MAIN', 5, 5)", order);
                }

                DocumentJob.RunAll(DocumentJob.Open(company), "MapWarehouseDocuments", Args("documents", StockPick("SO-1", 1, "P1", "3") + StockPick("SO-2", 1, "P1", "5"), DocumentTypes.SP), "ProcessWHStockPick", 2);

                Assert.Equal(3m, DocumentJob.Decimal(company, "select decQtyPicked from tblOrderDocDT where strOrdDocID = 'SO-1'"));
                Assert.Equal(5m, DocumentJob.Decimal(company, "select decQtyPicked from tblOrderDocDT where strOrdDocID = 'SO-2'"));
            }
        }

        [Fact]
        public void QuantityRules()
        {
            using (TestCompany company = NewCompany())
            {
                Adjust(company, Adjustment("ADJ-1", Line(1, "P1", "10", "<unitCost>5</unitCost>")), 1);
                company.Execute("insert into tblOrderDoc (strOrdDocID, intDocType, bitCleared, strCustName, dteJournalDate) values ('SO-1', 1, 0, 'C100', @p0)", DateTime.Today);
                company.Execute("insert into tblOrderDocDT (strOrdDocID, intLineNo, strPartNumber, strLocation, decQty, decQtyRemaining) values ('SO-1', 1, 'P1', 'MAIN', 20, 20)");
                company.Execute("insert into tblOrderDocDT (strOrdDocID, intLineNo, strPartNumber, strLocation, decQty, decQtyRemaining) values ('SO-1', 2, 'P1', 'MAIN', 2, 2)");

                // Without negative stock allowed, no more can be removed than is on hand; nothing
                // of the failed document stays.
                Assert.Contains("On Hand", AdjustmentError(company, Adjustment("ADJ-2", Line(1, "P1", "-11"))));
                Assert.Equal(10m, OnHand(company, "P1", "MAIN"));
                Assert.Equal(0m, DocumentJob.Decimal(company, "select count(*) from tblInvAdjDoc where strAdjDocID = 'ADJ-2'"));
                Assert.Contains("cannot be zero", AdjustmentError(company, Adjustment("ADJ-3", Line(1, "P1", "0"))));
                Assert.Contains("already exists", AdjustmentError(company, Adjustment("ADJ-1", Line(1, "P1", "1"))));

                Documents documents = DocumentJob.Open(company);
                Assert.Contains("must differ", DocumentJob.Error(documents, "MapInventoryTransfers", Args("inventoryTransfers", Transfer("TRF-1", "MAIN", "MAIN", "1")), "ProcessInventoryTransfer"));
                Assert.Contains("must be positive", DocumentJob.Error(documents, "MapInventoryTransfers", Args("inventoryTransfers", Transfer("TRF-1", "MAIN", "SHOP", "-1")), "ProcessInventoryTransfer"));

                // A pick may not exceed the order line's remainder or the stock on hand, and must be
                // for the order line's item.
                Assert.Contains("remaining on the order", DocumentJob.Error(documents, "MapWarehouseDocuments", Args("documents", StockPick("SO-1", 2, "P1", "3"), DocumentTypes.SP), "ProcessWHStockPick"));
                Assert.Contains("on hand", DocumentJob.Error(documents, "MapWarehouseDocuments", Args("documents", StockPick("SO-1", 1, "P1", "12"), DocumentTypes.SP), "ProcessWHStockPick"));
                Assert.Contains("is not for item", DocumentJob.Error(documents, "MapWarehouseDocuments", Args("documents", StockPick("SO-1", 1, "P2", "1"), DocumentTypes.SP), "ProcessWHStockPick"));
                Assert.Contains("does not exist or is closed", DocumentJob.Error(documents, "MapWarehouseDocuments", Args("documents", StockPick("SO-9", 1, "P1", "1"), DocumentTypes.SP), "ProcessWHStockPick"));
            }
        }
    }
}

/*
 * Implements the service contract by forwarding each call, with its arguments unchanged, to one of
 * three integration helpers. Enquiries serves every Get operation. Maintenance serves the Process
 * operations for vendors, customers, sales persons and inventory items, and Documents serves all
 * other Process operations. Each method creates a new helper instance for that single call and
 * returns its String result as is. The class adds no fields, validation or error handling, so
 * results and failures come from the helper that is called.
 */
using NorreLio.Integration;
using System;

namespace NorreLio.Services
{
    /// <summary>
    /// With no fields and no explicit constructor, WCF can create this class through the default
    /// constructor. Nothing is kept inside it from one call to the next.
    /// </summary>
    public class Processing : IProcessing
    {
        /// <summary>
        /// The contract name GetVendorsAll maps to the one-argument GetVendors overload, while
        /// GetVendors below maps to the two-argument overload. C# picks the overload by argument
        /// count.
        /// </summary>
        public String GetVendorsAll(String settingName)
        {
            return new Enquiries().GetVendors(settingName);
        }

        public String GetVendors(String settingName, String xmlString)
        {
            return new Enquiries().GetVendors(settingName, xmlString);
        }

        /// <summary>
        /// The By operation forwards the XML string to the string overload of GetPurchaseOrders.
        /// The plain name below forwards the date pair to the DateTime overload.
        /// </summary>
        public String GetPurchaseOrdersBy(String settingName, String xmlString)
        {
            return new Enquiries().GetPurchaseOrders(settingName, xmlString);
        }

        public String GetPurchaseOrders(String settingName, DateTime dateFrom, DateTime dateTo)
        {
            // The dates are not checked here, so a dateFrom later than dateTo reaches the helper
            // exactly as the caller sent it.
            return new Enquiries().GetPurchaseOrders(settingName, dateFrom, dateTo);
        }

        public String GetPurchaseInvoices(String settingName, DateTime dateFrom, DateTime dateTo)
        {
            return new Enquiries().GetPurchaseInvoices(settingName, dateFrom, dateTo);
        }

        public String GetPurchaseInvoicesBy(String settingName, String xmlString)
        {
            return new Enquiries().GetPurchaseInvoices(settingName, xmlString);
        }

        public String GetCustomersAll(String settingName)
        {
            return new Enquiries().GetCustomers(settingName);
        }

        public String GetCustomers(String settingName, String xmlString)
        {
            return new Enquiries().GetCustomers(settingName, xmlString);
        }

        public String GetSalesOrdersBy(String settingName, String xmlString)
        {
            return new Enquiries().GetSalesOrders(settingName, xmlString);
        }

        public String GetSalesOrders(String settingName, DateTime dateFrom, DateTime dateTo)
        {
            return new Enquiries().GetSalesOrders(settingName, dateFrom, dateTo);
        }

        /// <summary>
        /// strCustomer is forwarded as the fourth argument without a null or empty check. Whatever
        /// the caller supplies, including null, reaches the helper.
        /// </summary>
        public String GetSalesInvoices(String settingName, DateTime dateFrom, DateTime dateTo, String strCustomer)
        {
            return new Enquiries().GetSalesInvoices(settingName, dateFrom, dateTo, strCustomer);
        }

        public String GetSalesInvoicesBy(String settingName, String xmlString)
        {
            return new Enquiries().GetSalesInvoices(settingName, xmlString);
        }

        public String GetCustomerCategories(String settingName)
        {
            return new Enquiries().GetCustomerCategories(settingName);
        }

        public String GetInventoryCategories(String settingName)
        {
            return new Enquiries().GetInventoryCategories(settingName);
        }

        public String GetWebstoreCategories(String settingName)
        {
            return new Enquiries().GetWebstoreCategories(settingName);
        }

        /// <summary>
        /// Both location operations call the same helper method. This one passes false and
        /// GetInventoryLocationDefault passes true, which is the only difference between them.
        /// </summary>
        public String GetInventoryLocations(String settingName)
        {
            return new Enquiries().GetInventoryLocations(settingName, false);
        }

        public String GetInventoryLocationDefault(String settingName)
        {
            return new Enquiries().GetInventoryLocations(settingName, true);
        }

        /// <summary>
        /// This follows the same pairing as the vendor and customer operations. The All name calls
        /// the one-argument overload and the plain name calls the two-argument overload with the
        /// XML string.
        /// </summary>
        public String GetInventoryItemsAll(String settingName)
        {
            return new Enquiries().GetInventoryItems(settingName);
        }

        public String GetInventoryItems(String settingName, String xmlString)
        {
            return new Enquiries().GetInventoryItems(settingName, xmlString);
        }

        public String GetInventoryItemsByCategories(String settingName, String xmlString)
        {
            return new Enquiries().GetInventoryItemsByCategories(settingName, xmlString);
        }

        public String GetWebstoreItems(String settingName)
        {
            return new Enquiries().GetWebstoreItems(settingName);
        }

        public String GetWebstoreItemsByCategories(String settingName, String xmlString)
        {
            return new Enquiries().GetWebstoreItemsByCategories(settingName, xmlString);
        }

        /// <summary>
        /// GetInventoryAdjustmentsAll calls the one-argument overload and GetInventoryAdjustments
        /// the two-argument one. They appear in the reverse order from the interface, which has no
        /// effect because WCF binds operations by name.
        /// </summary>
        public String GetInventoryAdjustmentsAll(String settingName)
        {
            return new Enquiries().GetInventoryAdjustments(settingName);
        }

        public String GetInventoryAdjustments(String settingName, String xmlString)
        {
            return new Enquiries().GetInventoryAdjustments(settingName, xmlString);
        }

        /// <summary>
        /// This is the last Enquiries operation; every Get method in this class goes to Enquiries.
        /// </summary>
        public String GetTenderTypes(String settingName)
        {
            return new Enquiries().GetTenderTypes(settingName);
        }

        /// <summary>
        /// Maintenance serves only this method and the next three. The helper for each operation is
        /// chosen here, method by method, so a new Process operation must be routed to whichever
        /// helper exposes the matching method.
        /// </summary>
        public String ProcessVendors(String settingName, String xmlString)
        {
            return new Maintenance().ProcessVendors(settingName, xmlString);
        }

        public String ProcessCustomers(String settingName, String xmlString)
        {
            return new Maintenance().ProcessCustomers(settingName, xmlString);
        }

        public String ProcessSalesPersons(String settingName, String xmlString)
        {
            return new Maintenance().ProcessSalesPersons(settingName, xmlString);
        }

        public String ProcessInventoryItems(String settingName, String xmlString)
        {
            return new Maintenance().ProcessInventoryItems(settingName, xmlString);
        }

        /// <summary>
        /// From here on every Process operation goes to Documents. A fresh Documents instance is
        /// made per call, so no Documents object is reused between operations handled by this
        /// class.
        /// </summary>
        public String ProcessJournalEntries(String settingName, String xmlString)
        {
            return new Documents().ProcessJournalEntries(settingName, xmlString);
        }

        public String ProcessReceiptAndPaymentJournals(String settingName, String xmlString)
        {
            return new Documents().ProcessReceiptAndPaymentJournals(settingName, xmlString);
        }

        public String ProcessDepartments(String settingName, String xmlString)
        {
            return new Documents().ProcessDepartments(settingName, xmlString);
        }

        public String ProcessGeneralLedgerBalance(String settingName, String xmlString)
        {
            return new Documents().ProcessGeneralLedgerBalance(settingName, xmlString);
        }

        public String ProcessGeneralLedgerAccount(String settingName, String xmlString)
        {
            return new Documents().ProcessGeneralLedgerAccount(settingName, xmlString);
        }

        public String ProcessSalesTax(String settingName, String xmlString)
        {
            return new Documents().ProcessSalesTax(settingName, xmlString);
        }

        public String ProcessPurchaseQuotes(String settingName, String xmlString)
        {
            return new Documents().ProcessPurchaseQuotes(settingName, xmlString);
        }

        public String ProcessPurchaseOrders(String settingName, String xmlString)
        {
            return new Documents().ProcessPurchaseOrders(settingName, xmlString);
        }

        /// <summary>
        /// ProcessGRV keeps the same name on the helper. Like the others, it forwards settingName
        /// and xmlString unchanged.
        /// </summary>
        public String ProcessGRV(String settingName, String xmlString)
        {
            return new Documents().ProcessGRV(settingName, xmlString);
        }

        public String ProcessPurchaseInvoices(String settingName, String xmlString)
        {
            return new Documents().ProcessPurchaseInvoices(settingName, xmlString);
        }

        public String ProcessDebitNotes(String settingName, String xmlString)
        {
            return new Documents().ProcessDebitNotes(settingName, xmlString);
        }

        public String ProcessPayments(String settingName, String xmlString)
        {
            return new Documents().ProcessPayments(settingName, xmlString);
        }

        public String ProcessSalesFHQuotes(String settingName, String xmlString)
        {
            return new Documents().ProcessSalesFHQuotes(settingName, xmlString);
        }

        public String ProcessSalesQuotes(String settingName, String xmlString)
        {
            return new Documents().ProcessSalesQuotes(settingName, xmlString);
        }

        public String ProcessSalesOrders(String settingName, String xmlString)
        {
            return new Documents().ProcessSalesOrders(settingName, xmlString);
        }

        public String ProcessSalesInvoices(String settingName, String xmlString)
        {
            return new Documents().ProcessSalesInvoices(settingName, xmlString);
        }

        public String ProcessCreditNotes(String settingName, String xmlString)
        {
            return new Documents().ProcessCreditNotes(settingName, xmlString);
        }

        public String ProcessReceipts(String settingName, String xmlString)
        {
            return new Documents().ProcessReceipts(settingName, xmlString);
        }

        public String ProcessInventoryAdjustments(String settingName, String xmlString)
        {
            return new Documents().ProcessInventoryAdjustments(settingName, xmlString);
        }

        public String ProcessInventoryTransfers(String settingName, String xmlString)
        {
            return new Documents().ProcessInventoryTransfers(settingName, xmlString);
        }

        public String ProcessStockPick(String settingName, String xmlString)
        {
            // This is the last forwarding method. As in every method of this class, exceptions
            // thrown by the helper are not caught here and pass straight to the WCF layer.
            return new Documents().ProcessStockPick(settingName, xmlString);
        }
    }
}

/*
 * Declares the WCF service contract that clients call. Every operation takes a settingName string
 * as its first argument and returns a single String, so each result goes back as text. The Get
 * operations read data, with no filter, an XML string filter or a date range. The Process
 * operations send an XML string payload. The contract fixes only names and signatures; which
 * integration helper serves each operation is decided in the implementing class.
 */
using System;
using System.ServiceModel;

namespace NorreLio.Services
{
    /// <summary>
    /// ServiceContract exposes the interface through WCF. Only members that also carry
    /// OperationContract become callable operations, and every member here carries that tag.
    /// </summary>
    [ServiceContract]
    public interface IProcessing
    {
        /// <summary>
        /// WCF needs unique operation names within one contract. So the unfiltered and XML-filtered
        /// forms get distinct names, such as GetVendorsAll and GetVendors, instead of being C#
        /// overloads.
        /// </summary>
        [OperationContract]
        String GetVendorsAll(String settingName);

        [OperationContract]
        String GetVendors(String settingName, String xmlString);

        /// <summary>
        /// The By suffix marks the XML-filtered form, and the plain GetPurchaseOrders name is used
        /// for the date-range form. The implementation sends both names to overloads of one helper
        /// method.
        /// </summary>
        [OperationContract]
        String GetPurchaseOrdersBy(String settingName, String xmlString);

        /// <summary>
        /// dateFrom and dateTo are separate parameters. The contract sets no rule on their order or
        /// on whether the range is inclusive.
        /// </summary>
        [OperationContract]
        String GetPurchaseOrders(String settingName, DateTime dateFrom, DateTime dateTo);

        [OperationContract]
        String GetPurchaseInvoices(String settingName, DateTime dateFrom, DateTime dateTo);

        [OperationContract]
        String GetPurchaseInvoicesBy(String settingName, String xmlString);

        [OperationContract]
        String GetCustomersAll(String settingName);

        [OperationContract]
        String GetCustomers(String settingName, String xmlString);

        [OperationContract]
        String GetSalesOrdersBy(String settingName, String xmlString);

        [OperationContract]
        String GetSalesOrders(String settingName, DateTime dateFrom, DateTime dateTo);

        /// <summary>
        /// This is the only date-range operation with a third filter. strCustomer travels as plain
        /// text next to the two dates.
        /// </summary>
        [OperationContract]
        String GetSalesInvoices(String settingName, DateTime dateFrom, DateTime dateTo, String strCustomer);

        [OperationContract]
        String GetSalesInvoicesBy(String settingName, String xmlString);

        [OperationContract]
        String GetCustomerCategories(String settingName);

        [OperationContract]
        String GetInventoryCategories(String settingName);

        [OperationContract]
        String GetWebstoreCategories(String settingName);

        /// <summary>
        /// This and GetInventoryLocationDefault are separate operations, but the implementation
        /// serves both from one helper method. They differ only in the boolean it passes.
        /// </summary>
        [OperationContract]
        String GetInventoryLocations(String settingName);

        [OperationContract]
        String GetInventoryLocationDefault(String settingName);

        [OperationContract]
        String GetInventoryItemsAll(String settingName);

        [OperationContract]
        String GetInventoryItems(String settingName, String xmlString);

        [OperationContract]
        String GetInventoryItemsByCategories(String settingName, String xmlString);

        [OperationContract]
        String GetWebstoreItems(String settingName);

        [OperationContract]
        String GetWebstoreItemsByCategories(String settingName, String xmlString);

        [OperationContract]
        String GetInventoryAdjustments(String settingName, String xmlString);

        [OperationContract]
        String GetInventoryAdjustmentsAll(String settingName);

        [OperationContract]
        String GetTenderTypes(String settingName);

        /// <summary>
        /// From here every operation is a Process call that sends an XML string and gets a String
        /// back. The contract defines no schema for either, so the helper behind each operation
        /// sets the format.
        /// </summary>
        [OperationContract]
        String ProcessVendors(String settingName, String xmlString);

        [OperationContract]
        String ProcessCustomers(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesPersons(String settingName, String xmlString);

        [OperationContract]
        String ProcessInventoryItems(String settingName, String xmlString);

        [OperationContract]
        String ProcessJournalEntries(String settingName, String xmlString);

        [OperationContract]
        String ProcessReceiptAndPaymentJournals(String settingName, String xmlString);

        [OperationContract]
        String ProcessDepartments(String settingName, String xmlString);

        [OperationContract]
        String ProcessGeneralLedgerBalance(String settingName, String xmlString);

        [OperationContract]
        String ProcessGeneralLedgerAccount(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesTax(String settingName, String xmlString);

        [OperationContract]
        String ProcessPurchaseQuotes(String settingName, String xmlString);

        [OperationContract]
        String ProcessPurchaseOrders(String settingName, String xmlString);

        [OperationContract]
        String ProcessGRV(String settingName, String xmlString);

        [OperationContract]
        String ProcessPurchaseInvoices(String settingName, String xmlString);

        [OperationContract]
        String ProcessDebitNotes(String settingName, String xmlString);

        [OperationContract]
        String ProcessPayments(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesFHQuotes(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesQuotes(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesOrders(String settingName, String xmlString);

        [OperationContract]
        String ProcessSalesInvoices(String settingName, String xmlString);

        [OperationContract]
        String ProcessCreditNotes(String settingName, String xmlString);

        [OperationContract]
        String ProcessReceipts(String settingName, String xmlString);

        [OperationContract]
        String ProcessInventoryAdjustments(String settingName, String xmlString);

        [OperationContract]
        String ProcessInventoryTransfers(String settingName, String xmlString);

        [OperationContract]
        String ProcessStockPick(String settingName, String xmlString);
    }
}

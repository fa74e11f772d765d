namespace ObberenTest.ObberenService {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class ProcessingClient : System.ServiceModel.ClientBase<ObberenTest.ObberenService.IProcessing>, ObberenTest.ObberenService.IProcessing {
        
        public ProcessingClient() {
        }
        
        public ProcessingClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public ProcessingClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public ProcessingClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public ProcessingClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public string GetVendorsAll(string settingName) {
            return base.Channel.GetVendorsAll(settingName);
        }
        
        public string GetVendors(string settingName, string xmlString) {
            return base.Channel.GetVendors(settingName, xmlString);
        }
        
        public string GetPurchaseOrdersBy(string settingName, string xmlString) {
            return base.Channel.GetPurchaseOrdersBy(settingName, xmlString);
        }
        
        public string GetPurchaseOrders(string settingName, System.DateTime dateFrom, System.DateTime dateTo) {
            return base.Channel.GetPurchaseOrders(settingName, dateFrom, dateTo);
        }
        
        public string GetPurchaseInvoices(string settingName, System.DateTime dateFrom, System.DateTime dateTo) {
            return base.Channel.GetPurchaseInvoices(settingName, dateFrom, dateTo);
        }
        
        public string GetPurchaseInvoicesBy(string settingName, string xmlString) {
            return base.Channel.GetPurchaseInvoicesBy(settingName, xmlString);
        }
        
        public string GetCustomersAll(string settingName) {
            return base.Channel.GetCustomersAll(settingName);
        }
        
        public string GetCustomers(string settingName, string xmlString) {
            return base.Channel.GetCustomers(settingName, xmlString);
        }
        
        public string GetSalesOrdersBy(string settingName, string xmlString) {
            return base.Channel.GetSalesOrdersBy(settingName, xmlString);
        }
        
        public string GetSalesOrders(string settingName, System.DateTime dateFrom, System.DateTime dateTo) {
            return base.Channel.GetSalesOrders(settingName, dateFrom, dateTo);
        }
        
        public string GetSalesInvoices(string settingName, System.DateTime dateFrom, System.DateTime dateTo, string strCustomer) {
            return base.Channel.GetSalesInvoices(settingName, dateFrom, dateTo, strCustomer);
        }
        
        public string GetSalesInvoicesBy(string settingName, string xmlString) {
            return base.Channel.GetSalesInvoicesBy(settingName, xmlString);
        }
        
        public string GetCustomerCategories(string settingName) {
            return base.Channel.GetCustomerCategories(settingName);
        }
        
        public string GetInventoryCategories(string settingName) {
            return base.Channel.GetInventoryCategories(settingName);
        }
        
        public string GetWebstoreCategories(string settingName) {
            return base.Channel.GetWebstoreCategories(settingName);
        }
        
        public string GetInventoryLocations(string settingName) {
            return base.Channel.GetInventoryLocations(settingName);
        }
        
        public string GetInventoryLocationDefault(string settingName) {
            return base.Channel.GetInventoryLocationDefault(settingName);
        }
        
        public string GetInventoryItemsAll(string settingName) {
            return base.Channel.GetInventoryItemsAll(settingName);
        }
        
        public string GetInventoryItems(string settingName, string xmlString) {
            return base.Channel.GetInventoryItems(settingName, xmlString);
        }
        
        public string GetInventoryItemsByCategories(string settingName, string xmlString) {
            return base.Channel.GetInventoryItemsByCategories(settingName, xmlString);
        }
        
        public string GetWebstoreItems(string settingName) {
            return base.Channel.GetWebstoreItems(settingName);
        }
        
        public string GetWebstoreItemsByCategories(string settingName, string xmlString) {
            return base.Channel.GetWebstoreItemsByCategories(settingName, xmlString);
        }
        
        public string GetInventoryAdjustments(string settingName, string xmlString) {
            return base.Channel.GetInventoryAdjustments(settingName, xmlString);
        }
        
        public string GetInventoryAdjustmentsAll(string settingName) {
            return base.Channel.GetInventoryAdjustmentsAll(settingName);
        }
        
        public string GetTenderTypes(string settingName) {
            return base.Channel.GetTenderTypes(settingName);
        }
        
        public string ProcessVendors(string settingName, string xmlString) {
            return base.Channel.ProcessVendors(settingName, xmlString);
        }
        
        public string ProcessCustomers(string settingName, string xmlString) {
            return base.Channel.ProcessCustomers(settingName, xmlString);
        }
        
        public string ProcessSalesPersons(string settingName, string xmlString) {
            return base.Channel.ProcessSalesPersons(settingName, xmlString);
        }
        
        public string ProcessInventoryItems(string settingName, string xmlString) {
            return base.Channel.ProcessInventoryItems(settingName, xmlString);
        }
        
        public string ProcessJournalEntries(string settingName, string xmlString) {
            return base.Channel.ProcessJournalEntries(settingName, xmlString);
        }
        
        public string ProcessReceiptAndPaymentJournals(string settingName, string xmlString) {
            return base.Channel.ProcessReceiptAndPaymentJournals(settingName, xmlString);
        }
        
        public string ProcessDepartments(string settingName, string xmlString) {
            return base.Channel.ProcessDepartments(settingName, xmlString);
        }
        
        public string ProcessGeneralLedgerBalance(string settingName, string xmlString) {
            return base.Channel.ProcessGeneralLedgerBalance(settingName, xmlString);
        }
        
        public string ProcessGeneralLedgerAccount(string settingName, string xmlString) {
            return base.Channel.ProcessGeneralLedgerAccount(settingName, xmlString);
        }
        
        public string ProcessSalesTax(string settingName, string xmlString) {
            return base.Channel.ProcessSalesTax(settingName, xmlString);
        }
        
        public string ProcessPurchaseQuotes(string settingName, string xmlString) {
            return base.Channel.ProcessPurchaseQuotes(settingName, xmlString);
        }
        
        public string ProcessPurchaseOrders(string settingName, string xmlString) {
            return base.Channel.ProcessPurchaseOrders(settingName, xmlString);
        }
        
        public string ProcessGRV(string settingName, string xmlString) {
            return base.Channel.ProcessGRV(settingName, xmlString);
        }
        
        public string ProcessPurchaseInvoices(string settingName, string xmlString) {
            return base.Channel.ProcessPurchaseInvoices(settingName, xmlString);
        }
        
        public string ProcessDebitNotes(string settingName, string xmlString) {
            return base.Channel.ProcessDebitNotes(settingName, xmlString);
        }
        
        public string ProcessPayments(string settingName, string xmlString) {
            return base.Channel.ProcessPayments(settingName, xmlString);
        }
        
        public string ProcessSalesFHQuotes(string settingName, string xmlString) {
            return base.Channel.ProcessSalesFHQuotes(settingName, xmlString);
        }
        
        public string ProcessSalesQuotes(string settingName, string xmlString) {
            return base.Channel.ProcessSalesQuotes(settingName, xmlString);
        }
        
        public string ProcessSalesOrders(string settingName, string xmlString) {
            return base.Channel.ProcessSalesOrders(settingName, xmlString);
        }
        
        public string ProcessSalesInvoices(string settingName, string xmlString) {
            return base.Channel.ProcessSalesInvoices(settingName, xmlString);
        }
        
        public string ProcessCreditNotes(string settingName, string xmlString) {
            return base.Channel.ProcessCreditNotes(settingName, xmlString);
        }
        
        public string ProcessReceipts(string settingName, string xmlString) {
            return base.Channel.ProcessReceipts(settingName, xmlString);
        }
        
        public string ProcessInventoryAdjustments(string settingName, string xmlString) {
            return base.Channel.ProcessInventoryAdjustments(settingName, xmlString);
        }
        
        public string ProcessInventoryTransfers(string settingName, string xmlString) {
            return base.Channel.ProcessInventoryTransfers(settingName, xmlString);
        }
        
        public string ProcessStockPick(string settingName, string xmlString) {
            return base.Channel.ProcessStockPick(settingName, xmlString);
        }
    }
}

#pragma warning disable 1591

namespace NorreLio.Integration.ObberenWeb {
    using System;
    using System.Web.Services;
    using System.Diagnostics;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    using System.ComponentModel;
    using System.Data;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4161.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CalneroWebWPFSoap", Namespace="http://web.obberen.co.za/")]
    public class CalneroWebWPF : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback ReturnIndividualInstallKeyOperationCompleted;
        
        private System.Threading.SendOrPostCallback RegisterOperationCompleted;
        
        private System.Threading.SendOrPostCallback RegisterManualOperationCompleted;
        
        private System.Threading.SendOrPostCallback ActivateOnlyOperationCompleted;
        
        private System.Threading.SendOrPostCallback ActivateOnlyManualOperationCompleted;
        
        private System.Threading.SendOrPostCallback ReActivationOperationCompleted;
        
        private System.Threading.SendOrPostCallback DeActivationOperationCompleted;
        
        private System.Threading.SendOrPostCallback ChangeActPasswordOperationCompleted;
        
        private System.Threading.SendOrPostCallback ErrorReport2OperationCompleted;
        
        private System.Threading.SendOrPostCallback ErrorReportOperationCompleted;
        
        private System.Threading.SendOrPostCallback FindDealersOperationCompleted;
        
        private System.Threading.SendOrPostCallback FindAccountantsOperationCompleted;

        private System.Threading.SendOrPostCallback FindDealers2012OperationCompleted;
        
        private System.Threading.SendOrPostCallback FindAccountants2012OperationCompleted;

        private System.Threading.SendOrPostCallback UpdatesCheckOperationCompleted;
        
        private System.Threading.SendOrPostCallback UpdatesCheck2023OperationCompleted;

        private System.Threading.SendOrPostCallback RegisterUsingPrevReleaseOperationCompleted;
        
        private System.Threading.SendOrPostCallback ReturnProductActiveFlagOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetUsersCountOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetRegisteredUserDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback GetActivatedUserDetailsOperationCompleted;
        
        private System.Threading.SendOrPostCallback SendMailOperationCompleted;

        private bool useDefaultCredentialsSetExplicitly;

        /// <remarks/>
        public CalneroWebWPF() {
            this.Url = global::NorreLio.Integration.Properties.Settings.Default.WelteLin_ObberenWeb_CalneroWebWPF;
            if ((this.IsLocalFileSystemWebService(this.Url) == true)) {
                this.UseDefaultCredentials = true;
                this.useDefaultCredentialsSetExplicitly = false;
            }
            else {
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        /// <remarks/>
        public new string Url {
            get {
                return base.Url;
            }
            set {
                if ((((this.IsLocalFileSystemWebService(base.Url) == true) 
                            && (this.useDefaultCredentialsSetExplicitly == false)) 
                            && (this.IsLocalFileSystemWebService(value) == false))) {
                    base.UseDefaultCredentials = false;
                }
                base.Url = value;
            }
        }
        
        /// <remarks/>
        public new bool UseDefaultCredentials {
            get {
                return base.UseDefaultCredentials;
            }
            set {
                base.UseDefaultCredentials = value;
                this.useDefaultCredentialsSetExplicitly = true;
            }
        }
        
        /// <remarks/>
        public event ReturnIndividualInstallKeyCompletedEventHandler ReturnIndividualInstallKeyCompleted;
        
        /// <remarks/>
        public event RegisterCompletedEventHandler RegisterCompleted;
        
        /// <remarks/>
        public event RegisterManualCompletedEventHandler RegisterManualCompleted;
        
        /// <remarks/>
        public event ActivateOnlyCompletedEventHandler ActivateOnlyCompleted;
        
        /// <remarks/>
        public event ActivateOnlyManualCompletedEventHandler ActivateOnlyManualCompleted;
        
        /// <remarks/>
        public event ReActivationCompletedEventHandler ReActivationCompleted;
        
        /// <remarks/>
        public event DeActivationCompletedEventHandler DeActivationCompleted;
        
        /// <remarks/>
        public event ChangeActPasswordCompletedEventHandler ChangeActPasswordCompleted;
        
        /// <remarks/>
        public event ErrorReport2CompletedEventHandler ErrorReport2Completed;
        
        /// <remarks/>
        public event ErrorReportCompletedEventHandler ErrorReportCompleted;
        
        /// <remarks/>
        public event FindDealersCompletedEventHandler FindDealersCompleted;
        
        /// <remarks/>
        public event FindAccountantsCompletedEventHandler FindAccountantsCompleted;
        
        /// <remarks/>
        public event FindDealers2012CompletedEventHandler FindDealers2012Completed;
        
        /// <remarks/>
        public event FindAccountants2012CompletedEventHandler FindAccountants2012Completed;
        
        /// <remarks/>
        public event UpdatesCheckCompletedEventHandler UpdatesCheckCompleted;
        
        /// <remarks/>
        public event UpdatesCheck2023CompletedEventHandler UpdatesCheck2023Completed;
        
        /// <remarks/>
        public event RegisterUsingPrevReleaseCompletedEventHandler RegisterUsingPrevReleaseCompleted;
        
        /// <remarks/>
        public event ReturnProductActiveFlagCompletedEventHandler ReturnProductActiveFlagCompleted;
        
        /// <remarks/>
        public event GetUsersCountCompletedEventHandler GetUsersCountCompleted;
        
        /// <remarks/>
        public event GetRegisteredUserDetailsCompletedEventHandler GetRegisteredUserDetailsCompleted;
        
        /// <remarks/>
        public event GetActivatedUserDetailsCompletedEventHandler GetActivatedUserDetailsCompleted;
        
        /// <remarks/>
        public event SendMailCompletedEventHandler SendMailCompleted;
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ReturnIndividualInstallKey", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public string ReturnIndividualInstallKey(string uidVal, string uidVal2) {
            object[] results = this.Invoke("ReturnIndividualInstallKey", new object[] {
                        uidVal,
                        uidVal2});
            return ((string)(results[0]));
        }
        
        /// <remarks/>
        public void ReturnIndividualInstallKeyAsync(string uidVal, string uidVal2) {
            this.ReturnIndividualInstallKeyAsync(uidVal, uidVal2, null);
        }
        
        /// <remarks/>
        public void ReturnIndividualInstallKeyAsync(string uidVal, string uidVal2, object userState) {
            if ((this.ReturnIndividualInstallKeyOperationCompleted == null)) {
                this.ReturnIndividualInstallKeyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnReturnIndividualInstallKeyOperationCompleted);
            }
            this.InvokeAsync("ReturnIndividualInstallKey", new object[] {
                        uidVal,
                        uidVal2}, this.ReturnIndividualInstallKeyOperationCompleted, userState);
        }
        
        private void OnReturnIndividualInstallKeyOperationCompleted(object arg) {
            if ((this.ReturnIndividualInstallKeyCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ReturnIndividualInstallKeyCompleted(this, new ReturnIndividualInstallKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/Register", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister Register(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber, bool SEDAClient, string MajorDivision, string MajorGroup) {
            object[] results = this.Invoke("Register", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        OSv,
                        SoftV,
                        ProductNumber,
                        SEDAClient,
                        MajorDivision,
                        MajorGroup});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void RegisterAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber, bool SEDAClient, string MajorDivision, string MajorGroup) {
            this.RegisterAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, CoName, Contact, Address, City, Prov, Postal, Country, Phone, Fax, Email, MachineName, OSv, SoftV, ProductNumber, SEDAClient, MajorDivision, MajorGroup, null);
        }
        
        /// <remarks/>
        public void RegisterAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber, bool SEDAClient, string MajorDivision, string MajorGroup, object userState) {
            if ((this.RegisterOperationCompleted == null)) {
                this.RegisterOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRegisterOperationCompleted);
            }
            this.InvokeAsync("Register", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        OSv,
                        SoftV,
                        ProductNumber,
                        SEDAClient,
                        MajorDivision,
                        MajorGroup}, this.RegisterOperationCompleted, userState);
        }
        
        private void OnRegisterOperationCompleted(object arg) {
            if ((this.RegisterCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RegisterCompleted(this, new RegisterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/RegisterManual", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister RegisterManual(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string ActKey, int ProductNumber) {
            object[] results = this.Invoke("RegisterManual", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        ActKey,
                        ProductNumber});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void RegisterManualAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string ActKey, int ProductNumber) {
            this.RegisterManualAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, CoName, Contact, Address, City, Prov, Postal, Country, Phone, Fax, Email, MachineName, ActKey, ProductNumber, null);
        }
        
        /// <remarks/>
        public void RegisterManualAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string ActKey, int ProductNumber, object userState) {
            if ((this.RegisterManualOperationCompleted == null)) {
                this.RegisterManualOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRegisterManualOperationCompleted);
            }
            this.InvokeAsync("RegisterManual", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        ActKey,
                        ProductNumber}, this.RegisterManualOperationCompleted, userState);
        }
        
        private void OnRegisterManualOperationCompleted(object arg) {
            if ((this.RegisterManualCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RegisterManualCompleted(this, new RegisterManualCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ActivateOnly", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister ActivateOnly(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV, string Pwd, int ProductNumber) {
            object[] results = this.Invoke("ActivateOnly", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV,
                        Pwd,
                        ProductNumber});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void ActivateOnlyAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV, string Pwd, int ProductNumber) {
            this.ActivateOnlyAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, MachineName, OSv, SoftV, Pwd, ProductNumber, null);
        }
        
        /// <remarks/>
        public void ActivateOnlyAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV, string Pwd, int ProductNumber, object userState) {
            if ((this.ActivateOnlyOperationCompleted == null)) {
                this.ActivateOnlyOperationCompleted = new System.Threading.SendOrPostCallback(this.OnActivateOnlyOperationCompleted);
            }
            this.InvokeAsync("ActivateOnly", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV,
                        Pwd,
                        ProductNumber}, this.ActivateOnlyOperationCompleted, userState);
        }
        
        private void OnActivateOnlyOperationCompleted(object arg) {
            if ((this.ActivateOnlyCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ActivateOnlyCompleted(this, new ActivateOnlyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ActivateOnlyManual", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister ActivateOnlyManual(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string ActKey, string Pwd, int ProductNumber) {
            object[] results = this.Invoke("ActivateOnlyManual", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        ActKey,
                        Pwd,
                        ProductNumber});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void ActivateOnlyManualAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string ActKey, string Pwd, int ProductNumber) {
            this.ActivateOnlyManualAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, MachineName, ActKey, Pwd, ProductNumber, null);
        }
        
        /// <remarks/>
        public void ActivateOnlyManualAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string ActKey, string Pwd, int ProductNumber, object userState) {
            if ((this.ActivateOnlyManualOperationCompleted == null)) {
                this.ActivateOnlyManualOperationCompleted = new System.Threading.SendOrPostCallback(this.OnActivateOnlyManualOperationCompleted);
            }
            this.InvokeAsync("ActivateOnlyManual", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        ActKey,
                        Pwd,
                        ProductNumber}, this.ActivateOnlyManualOperationCompleted, userState);
        }
        
        private void OnActivateOnlyManualOperationCompleted(object arg) {
            if ((this.ActivateOnlyManualCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ActivateOnlyManualCompleted(this, new ActivateOnlyManualCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ReActivation", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister ReActivation(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV) {
            object[] results = this.Invoke("ReActivation", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void ReActivationAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV) {
            this.ReActivationAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, MachineName, OSv, SoftV, null);
        }
        
        /// <remarks/>
        public void ReActivationAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV, object userState) {
            if ((this.ReActivationOperationCompleted == null)) {
                this.ReActivationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnReActivationOperationCompleted);
            }
            this.InvokeAsync("ReActivation", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV}, this.ReActivationOperationCompleted, userState);
        }
        
        private void OnReActivationOperationCompleted(object arg) {
            if ((this.ReActivationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ReActivationCompleted(this, new ReActivationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/DeActivation", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister DeActivation(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV) {
            object[] results = this.Invoke("DeActivation", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void DeActivationAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV) {
            this.DeActivationAsync(InstallKey, HDDSerial, ProductID, uidVal, uidVal2, MachineName, OSv, SoftV, null);
        }
        
        /// <remarks/>
        public void DeActivationAsync(string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string MachineName, string OSv, string SoftV, object userState) {
            if ((this.DeActivationOperationCompleted == null)) {
                this.DeActivationOperationCompleted = new System.Threading.SendOrPostCallback(this.OnDeActivationOperationCompleted);
            }
            this.InvokeAsync("DeActivation", new object[] {
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        MachineName,
                        OSv,
                        SoftV}, this.DeActivationOperationCompleted, userState);
        }
        
        private void OnDeActivationOperationCompleted(object arg) {
            if ((this.DeActivationCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.DeActivationCompleted(this, new DeActivationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ChangeActPassword", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister ChangeActPassword(string InstallKey, string uidVal, string uidVal2, string OldPwd, string NewPwd) {
            object[] results = this.Invoke("ChangeActPassword", new object[] {
                        InstallKey,
                        uidVal,
                        uidVal2,
                        OldPwd,
                        NewPwd});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void ChangeActPasswordAsync(string InstallKey, string uidVal, string uidVal2, string OldPwd, string NewPwd) {
            this.ChangeActPasswordAsync(InstallKey, uidVal, uidVal2, OldPwd, NewPwd, null);
        }
        
        /// <remarks/>
        public void ChangeActPasswordAsync(string InstallKey, string uidVal, string uidVal2, string OldPwd, string NewPwd, object userState) {
            if ((this.ChangeActPasswordOperationCompleted == null)) {
                this.ChangeActPasswordOperationCompleted = new System.Threading.SendOrPostCallback(this.OnChangeActPasswordOperationCompleted);
            }
            this.InvokeAsync("ChangeActPassword", new object[] {
                        InstallKey,
                        uidVal,
                        uidVal2,
                        OldPwd,
                        NewPwd}, this.ChangeActPasswordOperationCompleted, userState);
        }
        
        private void OnChangeActPasswordOperationCompleted(object arg) {
            if ((this.ChangeActPasswordCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ChangeActPasswordCompleted(this, new ChangeActPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ErrorReport2", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void ErrorReport2(string uidVal, string uidVal2, string EmailAddress, string vMessage, string vStack) {
            this.Invoke("ErrorReport2", new object[] {
                        uidVal,
                        uidVal2,
                        EmailAddress,
                        vMessage,
                        vStack});
        }
        
        /// <remarks/>
        public void ErrorReport2Async(string uidVal, string uidVal2, string EmailAddress, string vMessage, string vStack) {
            this.ErrorReport2Async(uidVal, uidVal2, EmailAddress, vMessage, vStack, null);
        }
        
        /// <remarks/>
        public void ErrorReport2Async(string uidVal, string uidVal2, string EmailAddress, string vMessage, string vStack, object userState) {
            if ((this.ErrorReport2OperationCompleted == null)) {
                this.ErrorReport2OperationCompleted = new System.Threading.SendOrPostCallback(this.OnErrorReport2OperationCompleted);
            }
            this.InvokeAsync("ErrorReport2", new object[] {
                        uidVal,
                        uidVal2,
                        EmailAddress,
                        vMessage,
                        vStack}, this.ErrorReport2OperationCompleted, userState);
        }
        
        private void OnErrorReport2OperationCompleted(object arg) {
            if ((this.ErrorReport2Completed != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ErrorReport2Completed(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ErrorReport", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public void ErrorReport(string uidVal, string uidVal2, string vMessage, string vStack) {
            this.Invoke("ErrorReport", new object[] {
                        uidVal,
                        uidVal2,
                        vMessage,
                        vStack});
        }
        
        /// <remarks/>
        public void ErrorReportAsync(string uidVal, string uidVal2, string vMessage, string vStack) {
            this.ErrorReportAsync(uidVal, uidVal2, vMessage, vStack, null);
        }
        
        /// <remarks/>
        public void ErrorReportAsync(string uidVal, string uidVal2, string vMessage, string vStack, object userState) {
            if ((this.ErrorReportOperationCompleted == null)) {
                this.ErrorReportOperationCompleted = new System.Threading.SendOrPostCallback(this.OnErrorReportOperationCompleted);
            }
            this.InvokeAsync("ErrorReport", new object[] {
                        uidVal,
                        uidVal2,
                        vMessage,
                        vStack}, this.ErrorReportOperationCompleted, userState);
        }
        
        private void OnErrorReportOperationCompleted(object arg) {
            if ((this.ErrorReportCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ErrorReportCompleted(this, new System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/FindDealers", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet FindDealers() {
            object[] results = this.Invoke("FindDealers", new object[0]);
            return ((System.Data.DataSet)(results[0]));
        }
        
        /// <remarks/>
        public void FindDealersAsync() {
            this.FindDealersAsync(null);
        }
        
        /// <remarks/>
        public void FindDealersAsync(object userState) {
            if ((this.FindDealersOperationCompleted == null)) {
                this.FindDealersOperationCompleted = new System.Threading.SendOrPostCallback(this.OnFindDealersOperationCompleted);
            }
            this.InvokeAsync("FindDealers", new object[0], this.FindDealersOperationCompleted, userState);
        }
        
        private void OnFindDealersOperationCompleted(object arg) {
            if ((this.FindDealersCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.FindDealersCompleted(this, new FindDealersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/FindAccountants", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet FindAccountants() {
            object[] results = this.Invoke("FindAccountants", new object[0]);
            return ((System.Data.DataSet)(results[0]));
        }
        
        /// <remarks/>
        public void FindAccountantsAsync() {
            this.FindAccountantsAsync(null);
        }
        
        /// <remarks/>
        public void FindAccountantsAsync(object userState) {
            if ((this.FindAccountantsOperationCompleted == null)) {
                this.FindAccountantsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnFindAccountantsOperationCompleted);
            }
            this.InvokeAsync("FindAccountants", new object[0], this.FindAccountantsOperationCompleted, userState);
        }
        
        private void OnFindAccountantsOperationCompleted(object arg) {
            if ((this.FindAccountantsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.FindAccountantsCompleted(this, new FindAccountantsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/FindDealers2012", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet FindDealers2012(int intCountryType) {
            object[] results = this.Invoke("FindDealers2012", new object[] {
                        intCountryType});
            return ((System.Data.DataSet)(results[0]));
        }
        
        /// <remarks/>
        public void FindDealers2012Async(int intCountryType) {
            this.FindDealers2012Async(intCountryType, null);
        }
        
        /// <remarks/>
        public void FindDealers2012Async(int intCountryType, object userState) {
            if ((this.FindDealers2012OperationCompleted == null)) {
                this.FindDealers2012OperationCompleted = new System.Threading.SendOrPostCallback(this.OnFindDealers2012OperationCompleted);
            }
            this.InvokeAsync("FindDealers2012", new object[] {
                        intCountryType}, this.FindDealers2012OperationCompleted, userState);
        }
        
        private void OnFindDealers2012OperationCompleted(object arg) {
            if ((this.FindDealers2012Completed != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.FindDealers2012Completed(this, new FindDealers2012CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/FindAccountants2012", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataSet FindAccountants2012(int intCountryType) {
            object[] results = this.Invoke("FindAccountants2012", new object[] {
                        intCountryType});
            return ((System.Data.DataSet)(results[0]));
        }
        
        /// <remarks/>
        public void FindAccountants2012Async(int intCountryType) {
            this.FindAccountants2012Async(intCountryType, null);
        }
        
        /// <remarks/>
        public void FindAccountants2012Async(int intCountryType, object userState) {
            if ((this.FindAccountants2012OperationCompleted == null)) {
                this.FindAccountants2012OperationCompleted = new System.Threading.SendOrPostCallback(this.OnFindAccountants2012OperationCompleted);
            }
            this.InvokeAsync("FindAccountants2012", new object[] {
                        intCountryType}, this.FindAccountants2012OperationCompleted, userState);
        }
        
        private void OnFindAccountants2012OperationCompleted(object arg) {
            if ((this.FindAccountants2012Completed != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.FindAccountants2012Completed(this, new FindAccountants2012CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/UpdatesCheck", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clUpdate UpdatesCheck(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn) {
            object[] results = this.Invoke("UpdatesCheck", new object[] {
                        uidVal,
                        uidVal2,
                        YearRelease,
                        Product,
                        BuildOn});
            return ((clUpdate)(results[0]));
        }
        
        /// <remarks/>
        public void UpdatesCheckAsync(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn) {
            this.UpdatesCheckAsync(uidVal, uidVal2, YearRelease, Product, BuildOn, null);
        }
        
        /// <remarks/>
        public void UpdatesCheckAsync(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn, object userState) {
            if ((this.UpdatesCheckOperationCompleted == null)) {
                this.UpdatesCheckOperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdatesCheckOperationCompleted);
            }
            this.InvokeAsync("UpdatesCheck", new object[] {
                        uidVal,
                        uidVal2,
                        YearRelease,
                        Product,
                        BuildOn}, this.UpdatesCheckOperationCompleted, userState);
        }
        
        private void OnUpdatesCheckOperationCompleted(object arg) {
            if ((this.UpdatesCheckCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UpdatesCheckCompleted(this, new UpdatesCheckCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/UpdatesCheck2023", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clUpdate UpdatesCheck2023(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn, int CountryType) {
            object[] results = this.Invoke("UpdatesCheck2023", new object[] {
                        uidVal,
                        uidVal2,
                        YearRelease,
                        Product,
                        BuildOn,
                        CountryType});
            return ((clUpdate)(results[0]));
        }
        
        /// <remarks/>
        public void UpdatesCheck2023Async(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn, int CountryType) {
            this.UpdatesCheck2023Async(uidVal, uidVal2, YearRelease, Product, BuildOn, CountryType, null);
        }
        
        /// <remarks/>
        public void UpdatesCheck2023Async(string uidVal, string uidVal2, int YearRelease, int Product, int BuildOn, int CountryType, object userState) {
            if ((this.UpdatesCheck2023OperationCompleted == null)) {
                this.UpdatesCheck2023OperationCompleted = new System.Threading.SendOrPostCallback(this.OnUpdatesCheck2023OperationCompleted);
            }
            this.InvokeAsync("UpdatesCheck2023", new object[] {
                        uidVal,
                        uidVal2,
                        YearRelease,
                        Product,
                        BuildOn,
                        CountryType}, this.UpdatesCheck2023OperationCompleted, userState);
        }
        
        private void OnUpdatesCheck2023OperationCompleted(object arg) {
            if ((this.UpdatesCheck2023Completed != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.UpdatesCheck2023Completed(this, new UpdatesCheck2023CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }

        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/RegisterUsingPrevRelease", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public clRegister RegisterUsingPrevRelease(string InstallKeyPrev, string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber) {
            object[] results = this.Invoke("RegisterUsingPrevRelease", new object[] {
                        InstallKeyPrev,
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        OSv,
                        SoftV,
                        ProductNumber});
            return ((clRegister)(results[0]));
        }
        
        /// <remarks/>
        public void RegisterUsingPrevReleaseAsync(string InstallKeyPrev, string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber) {
            this.RegisterUsingPrevReleaseAsync(InstallKeyPrev, InstallKey, HDDSerial, ProductID, uidVal, uidVal2, CoName, Contact, Address, City, Prov, Postal, Country, Phone, Fax, Email, MachineName, OSv, SoftV, ProductNumber, null);
        }
        
        /// <remarks/>
        public void RegisterUsingPrevReleaseAsync(string InstallKeyPrev, string InstallKey, string HDDSerial, string ProductID, string uidVal, string uidVal2, string CoName, string Contact, string Address, string City, string Prov, string Postal, string Country, string Phone, string Fax, string Email, string MachineName, string OSv, string SoftV, int ProductNumber, object userState) {
            if ((this.RegisterUsingPrevReleaseOperationCompleted == null)) {
                this.RegisterUsingPrevReleaseOperationCompleted = new System.Threading.SendOrPostCallback(this.OnRegisterUsingPrevReleaseOperationCompleted);
            }
            this.InvokeAsync("RegisterUsingPrevRelease", new object[] {
                        InstallKeyPrev,
                        InstallKey,
                        HDDSerial,
                        ProductID,
                        uidVal,
                        uidVal2,
                        CoName,
                        Contact,
                        Address,
                        City,
                        Prov,
                        Postal,
                        Country,
                        Phone,
                        Fax,
                        Email,
                        MachineName,
                        OSv,
                        SoftV,
                        ProductNumber}, this.RegisterUsingPrevReleaseOperationCompleted, userState);
        }
        
        private void OnRegisterUsingPrevReleaseOperationCompleted(object arg) {
            if ((this.RegisterUsingPrevReleaseCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.RegisterUsingPrevReleaseCompleted(this, new RegisterUsingPrevReleaseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/ReturnProductActiveFlag", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool ReturnProductActiveFlag(string InstallKey) {
            object[] results = this.Invoke("ReturnProductActiveFlag", new object[] {
                        InstallKey});
            return ((bool)(results[0]));
        }
        
        /// <remarks/>
        public void ReturnProductActiveFlagAsync(string InstallKey) {
            this.ReturnProductActiveFlagAsync(InstallKey, null);
        }
        
        /// <remarks/>
        public void ReturnProductActiveFlagAsync(string InstallKey, object userState) {
            if ((this.ReturnProductActiveFlagOperationCompleted == null)) {
                this.ReturnProductActiveFlagOperationCompleted = new System.Threading.SendOrPostCallback(this.OnReturnProductActiveFlagOperationCompleted);
            }
            this.InvokeAsync("ReturnProductActiveFlag", new object[] {
                        InstallKey}, this.ReturnProductActiveFlagOperationCompleted, userState);
        }
        
        private void OnReturnProductActiveFlagOperationCompleted(object arg) {
            if ((this.ReturnProductActiveFlagCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.ReturnProductActiveFlagCompleted(this, new ReturnProductActiveFlagCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/GetUsersCount", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataTable GetUsersCount(string stryKeyCode) {
            object[] results = this.Invoke("GetUsersCount", new object[] {
                        stryKeyCode});
            return ((System.Data.DataTable)(results[0]));
        }
        
        /// <remarks/>
        public void GetUsersCountAsync(string stryKeyCode) {
            this.GetUsersCountAsync(stryKeyCode, null);
        }
        
        /// <remarks/>
        public void GetUsersCountAsync(string stryKeyCode, object userState) {
            if ((this.GetUsersCountOperationCompleted == null)) {
                this.GetUsersCountOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetUsersCountOperationCompleted);
            }
            this.InvokeAsync("GetUsersCount", new object[] {
                        stryKeyCode}, this.GetUsersCountOperationCompleted, userState);
        }
        
        private void OnGetUsersCountOperationCompleted(object arg) {
            if ((this.GetUsersCountCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetUsersCountCompleted(this, new GetUsersCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/GetRegisteredUserDetails", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataTable GetRegisteredUserDetails(string stryKeyCode) {
            object[] results = this.Invoke("GetRegisteredUserDetails", new object[] {
                        stryKeyCode});
            return ((System.Data.DataTable)(results[0]));
        }
        
        /// <remarks/>
        public void GetRegisteredUserDetailsAsync(string stryKeyCode) {
            this.GetRegisteredUserDetailsAsync(stryKeyCode, null);
        }
        
        /// <remarks/>
        public void GetRegisteredUserDetailsAsync(string stryKeyCode, object userState) {
            if ((this.GetRegisteredUserDetailsOperationCompleted == null)) {
                this.GetRegisteredUserDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetRegisteredUserDetailsOperationCompleted);
            }
            this.InvokeAsync("GetRegisteredUserDetails", new object[] {
                        stryKeyCode}, this.GetRegisteredUserDetailsOperationCompleted, userState);
        }
        
        private void OnGetRegisteredUserDetailsOperationCompleted(object arg) {
            if ((this.GetRegisteredUserDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetRegisteredUserDetailsCompleted(this, new GetRegisteredUserDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/GetActivatedUserDetails", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public System.Data.DataTable GetActivatedUserDetails(string stryKeyCode) {
            object[] results = this.Invoke("GetActivatedUserDetails", new object[] {
                        stryKeyCode});
            return ((System.Data.DataTable)(results[0]));
        }
        
        /// <remarks/>
        public void GetActivatedUserDetailsAsync(string stryKeyCode) {
            this.GetActivatedUserDetailsAsync(stryKeyCode, null);
        }
        
        /// <remarks/>
        public void GetActivatedUserDetailsAsync(string stryKeyCode, object userState) {
            if ((this.GetActivatedUserDetailsOperationCompleted == null)) {
                this.GetActivatedUserDetailsOperationCompleted = new System.Threading.SendOrPostCallback(this.OnGetActivatedUserDetailsOperationCompleted);
            }
            this.InvokeAsync("GetActivatedUserDetails", new object[] {
                        stryKeyCode}, this.GetActivatedUserDetailsOperationCompleted, userState);
        }
        
        private void OnGetActivatedUserDetailsOperationCompleted(object arg) {
            if ((this.GetActivatedUserDetailsCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.GetActivatedUserDetailsCompleted(this, new GetActivatedUserDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://web.obberen.co.za/SendMail", RequestNamespace="http://web.obberen.co.za/", ResponseNamespace="http://web.obberen.co.za/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public int SendMail(string strMailId, string strMessageBody, string strSubject) {
            object[] results = this.Invoke("SendMail", new object[] {
                        strMailId,
                        strMessageBody,
                        strSubject});
            return ((int)(results[0]));
        }
        
        /// <remarks/>
        public void SendMailAsync(string strMailId, string strMessageBody, string strSubject) {
            this.SendMailAsync(strMailId, strMessageBody, strSubject, null);
        }
        
        /// <remarks/>
        public void SendMailAsync(string strMailId, string strMessageBody, string strSubject, object userState) {
            if ((this.SendMailOperationCompleted == null)) {
                this.SendMailOperationCompleted = new System.Threading.SendOrPostCallback(this.OnSendMailOperationCompleted);
            }
            this.InvokeAsync("SendMail", new object[] {
                        strMailId,
                        strMessageBody,
                        strSubject}, this.SendMailOperationCompleted, userState);
        }
        
        private void OnSendMailOperationCompleted(object arg) {
            if ((this.SendMailCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.SendMailCompleted(this, new SendMailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        /// <remarks/>
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
        
        private bool IsLocalFileSystemWebService(string url) {
            if (((url == null) 
                        || (url == string.Empty))) {
                return false;
            }
            System.Uri wsUri = new System.Uri(url);
            if (((wsUri.Port >= 1024) 
                        && (string.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) == 0))) {
                return true;
            }
            return false;
        }
    }
}

#pragma warning restore 1591

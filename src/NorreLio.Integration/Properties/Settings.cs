namespace NorreLio.Integration.Properties {
    
    
    /// <summary>
    /// The library's application settings. The licence service URL defaults to this machine; a
    /// host overrides it in its app.config, in the applicationSettings section
    /// NorreLio.Integration.Properties.Settings.
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.SpecialSettingAttribute(global::System.Configuration.SpecialSetting.WebServiceUrl)]
        [global::System.Configuration.DefaultSettingValueAttribute("http://localhost:8090/CalneroWebWPF.asmx")]
        public string WelteLin_ObberenWeb_CalneroWebWPF {
            get {
                return ((string)(this["WelteLin_ObberenWeb_CalneroWebWPF"]));
            }
        }
    }
}

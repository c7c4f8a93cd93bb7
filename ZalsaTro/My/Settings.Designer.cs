namespace ZalsaTro.My {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")]
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase {
        
        private static MySettings defaultInstance = ((MySettings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new MySettings())));
        
        public static MySettings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("-DKAC2013 -pTORTERIO_DWFex4Plot")]
        public string Param {
            get {
                return ((string)(this["Param"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("24.0.Bricscad (x64 Cnt)")]
        public string BricsCADPath {
            get {
                return ((string)(this["BricsCADPath"]));
            }
            set {
                this["BricsCADPath"] = value;
            }
        }
    }
}

namespace ZalsaTro.My {
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MySettingsProperty {
        
        [global::System.Diagnostics.DebuggerHiddenAttribute()]
        internal static global::ZalsaTro.My.MySettings Settings {
            get {
                return global::ZalsaTro.My.MySettings.Default;
            }
        }
    }
}

/*
 * Holds a single ApplicationBase for ZalsaTro, created with the class and handed out by the
 * Application property, so every caller shares that one instance.
 */
namespace ZalsaTro.My {
    
    
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MyProject {
        
        private static readonly global::Microsoft.VisualBasic.ApplicationServices.ApplicationBase application = new global::Microsoft.VisualBasic.ApplicationServices.ApplicationBase();
        
        internal static global::Microsoft.VisualBasic.ApplicationServices.ApplicationBase Application {
            get {
                return application;
            }
        }
    }
}

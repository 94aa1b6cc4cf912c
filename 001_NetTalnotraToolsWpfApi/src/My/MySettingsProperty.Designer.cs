#pragma warning disable 1591

namespace Net.Talnotra.Tools.Wpf.Api.My {
    
    
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed class MySettingsProperty {
        
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::Net.Talnotra.Tools.Wpf.Api.My.MySettings Settings {
            get {
                return global::Net.Talnotra.Tools.Wpf.Api.My.MySettings.Default;
            }
        }
    }
}

#pragma warning restore 1591

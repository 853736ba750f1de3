namespace XMLOUTtoFEMAP.My {
    [global::Microsoft.VisualBasic.HideModuleNameAttribute(), global::System.Diagnostics.DebuggerNonUserCodeAttribute(), global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal static class MySettingsProperty {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::XMLOUTtoFEMAP.My.MySettings Settings {
            get {
                return global::XMLOUTtoFEMAP.My.MySettings.Default;
            }
        }
    }
}

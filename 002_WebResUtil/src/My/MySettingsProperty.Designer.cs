namespace WebRes.Util.My
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal sealed class MySettingsProperty
    {
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::WebRes.Util.My.MySettings Settings
        {
            get
            {
                return global::WebRes.Util.My.MySettings.Default;
            }
        }
    }
}

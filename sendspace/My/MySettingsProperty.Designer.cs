using Microsoft.VisualBasic;
using System.ComponentModel.Design;
using System.Diagnostics;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
namespace sendspace.My
{
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal sealed class MySettingsProperty
    {

        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
        internal static global::sendspace.My.MySettings Settings
        {
            get
            {
                return global::sendspace.My.MySettings.Default;
            }
        }
    }
}

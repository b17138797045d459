/*
 * Gives this assembly the Visual Basic Computer object through an internal subclass, hidden from
 * editors, with a debugger-hidden empty constructor.
 */
using System.ComponentModel;

namespace WebRes.Util.My
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "11.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.Computer
    {
        [global::System.Diagnostics.DebuggerHidden]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public MyComputer()
        {
        }
    }
}

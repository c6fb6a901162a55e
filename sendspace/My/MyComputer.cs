using System.Diagnostics;

using System.CodeDom.Compiler;
using Microsoft.VisualBasic;
using System.ComponentModel;
using Microsoft.VisualBasic.Devices;
namespace sendspace.My
{
    [EditorBrowsable(EditorBrowsableState.Never)]
    [GeneratedCode("MyTemplate", "8.0.0.0")]
    internal class MyComputer : Computer
    {
        [EditorBrowsable(EditorBrowsableState.Never)]
        [DebuggerHidden()]
        public MyComputer()
        {
        }
    }
}

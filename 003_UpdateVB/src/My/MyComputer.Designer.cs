namespace UpdateVB.My {
    using System.ComponentModel;
    using System.Diagnostics;
    using Microsoft.VisualBasic;
    
    
    /// <summary>
    ///MyComputer class is the facilitator to various Device objects.
    ///</summary>
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    internal class MyComputer : global::Microsoft.VisualBasic.Devices.Computer {
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        [DebuggerHidden()]
        public MyComputer() {
        }
    }
}

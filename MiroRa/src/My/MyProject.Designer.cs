#pragma warning disable 1591

namespace MiroRa.My {
    
    
    /// <summary>
    /// MyProject: the My namespace's entry point, giving the process its Computer.
    /// </summary>
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal static class MyProject {
        
        private static readonly MyComputer m_Computer = new MyComputer();
        
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Computer")]
        internal static MyComputer Computer {
            [global::System.Diagnostics.DebuggerHiddenAttribute()]
            get {
                return m_Computer;
            }
        }
    }
}

#pragma warning restore 1591

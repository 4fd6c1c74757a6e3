namespace ConvertROM.My {
    
    
    /// <summary>
    /// my-project class.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    internal static class MyProject {
        
        private static readonly MyApplication application = new MyApplication();
        
        internal static MyApplication Application {
            [global::System.Diagnostics.DebuggerHidden()]
            get {
                return application;
            }
        }
    }
}

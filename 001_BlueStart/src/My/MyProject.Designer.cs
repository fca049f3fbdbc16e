namespace BlueStart.My {
    /// <summary>
    /// The My project object that MyApplication, MyComputer and the settings hang from.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule()]
    [Microsoft.VisualBasic.HideModuleName()]
    internal static class MyProject {
        private static readonly MyApplication application = new MyApplication();

        internal static MyApplication Application {
            get {
                return application;
            }
        }
    }
}

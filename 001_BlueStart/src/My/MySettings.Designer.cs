namespace BlueStart.My {
    /// <summary>
    /// The application settings of BlueStart (it defines none of its own).
    /// </summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal sealed partial class MySettings : global::System.Configuration.ApplicationSettingsBase {
        private static readonly MySettings defaultInstance = (MySettings)global::System.Configuration.SettingsBase.Synchronized(new MySettings());

        internal static MySettings Default {
            get {
                return defaultInstance;
            }
        }
    }
}

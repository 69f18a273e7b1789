namespace Ixlarix.LorraNor.ClientApplication {
    
    /// <summary>
    /// Settings class. 
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0")]
    internal sealed class App : global::System.Configuration.ApplicationSettingsBase {
        private static App defaultInstance = ((App)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new App())));
        public static App Default {
            get {
                return defaultInstance;
            }
        }
        
        /// <summary>
        /// Address of the game server.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("127.0.0.1")]
        public string ServerAddress {
            get {
                return ((string)(this["ServerAddress"]));
            }
        }
        
        /// <summary>
        /// Port of the game server.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("4530")]
        public int ServerPort {
            get {
                return ((int)(this["ServerPort"]));
            }
        }
        
        /// <summary>
        /// Keep-alive port of the game server.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("4531")]
        public int KeepAliveServerPort {
            get {
                return ((int)(this["KeepAliveServerPort"]));
            }
        }
        
        /// <summary>
        /// Keep-alive period, in milliseconds.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("30000")]
        public int KeepAlivePeriod {
            get {
                return ((int)(this["KeepAlivePeriod"]));
            }
        }
        
        /// <summary>
        /// Version of the client, sent to the server in the handshake.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1.0.0")]
        public string ClientVersion {
            get {
                return ((string)(this["ClientVersion"]));
            }
        }
        
        /// <summary>
        /// Milliseconds the login waits for the server's handshake.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("30000")]
        public int ConnectTimeout {
            get {
                return ((int)(this["ConnectTimeout"]));
            }
        }
        
        /// <summary>
        /// Threads of the message dispatcher: one, so the server's events are handled in the order
        /// they come (a seat after its table).
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public int DispatchThreads {
            get {
                return ((int)(this["DispatchThreads"]));
            }
        }
        
        /// <summary>
        /// Page of a user's statistics, the user name appended (the statistics dialog).
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1/BW/Stats/Medie.aspx?U=")]
        public string StatisticsUrl {
            get {
                return ((string)(this["StatisticsUrl"]));
            }
        }
    }
}

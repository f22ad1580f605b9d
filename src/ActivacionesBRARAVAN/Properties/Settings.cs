/*
 * Gives the library one shared settings instance. Each property reads its value through the base
 * class indexer under its own name, which takes it from the program's configuration or, when it is
 * absent there, from the property's default value attribute. The properties are application-scoped
 * and have no setters, so this class cannot change them at runtime.
 */
namespace ActivacionesBRARAVAN.Properties
{
    /// <summary>
    /// Configuración de la biblioteca (sección applicationSettings del archivo .config del programa);
    /// los valores por omisión apuntan a este equipo.
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the instance so that access from several threads is serialized by the
        /// settings base class.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8095/Activaciones")]
        public string WebServiceActivacion
        {
            // The indexer key must equal the property name, or the lookup does not find the
            // setting.
            get { return ((string)(this["WebServiceActivacion"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=|DataDirectory|\\ptsActivaciones.mdb")]
        public string ptsActivacionesConnectionString
        {
            // |DataDirectory| is replaced with the application's data directory when the
            // connection opens.
            get { return ((string)(this["ptsActivacionesConnectionString"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=|DataDirectory|\\ptsActivaciones.mdb")]
        public string ptsActivacionesConnectionString64
        {
            // A second connection string for the same database file that differs only in the
            // provider.
            get { return ((string)(this["ptsActivacionesConnectionString64"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8095/WSServiciosBraravan/ServiciosBraravan.asmx")]
        public string ActivacionesBRARAVAN_WSServiciosBraravan_ServiciosBraravan
        {
            // The key is the full property name, including the underscores.
            get { return ((string)(this["ActivacionesBRARAVAN_WSServiciosBraravan_ServiciosBraravan"])); }
        }
    }
}

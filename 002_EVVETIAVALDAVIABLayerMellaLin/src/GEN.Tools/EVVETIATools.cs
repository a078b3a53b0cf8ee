using System;
using System.Configuration;
using System.IO;

namespace EVVETIA.GEN.Tools
{
    /// <summary>
    /// Helpers shared by the server and its clients.
    /// </summary>
    public class EVVETIATools
    {
        /// <summary>
        /// Reads an appSettings value from another program's .config file. A relative file name is
        /// taken from this program's folder. A missing file or key gives null, as
        /// ConfigurationManager.AppSettings does.
        /// </summary>
        public string GetKeyValueFromConfigFile(string configFileName, string key)
        {
            string path = configFileName;
            if (!Path.IsPathRooted(path))
                path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path);

            ExeConfigurationFileMap map = new ExeConfigurationFileMap();
            map.ExeConfigFilename = path;
            Configuration config = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
            KeyValueConfigurationElement element = config.AppSettings.Settings[key];
            return element == null ? null : element.Value;
        }
    }
}

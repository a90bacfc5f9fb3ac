using System;

namespace FendeLor
{
    /// <summary>
    /// Event arguments carrying the changed configuration data and its file path
    /// </summary>
    public class ConfigFileHasChangedEventArgs<ConfigDataType> : EventArgs
    {
        /// <summary>
        /// These are public fields, so any subscriber can change what later subscribers of the same
        /// event see.
        /// </summary>
        public ConfigDataType ConfigData;
        public String ConfigFilePath;

        public ConfigFileHasChangedEventArgs(ConfigDataType config, String configFilePath)
        {
            ConfigData = config;
            ConfigFilePath = configFilePath;
        }

    }
}

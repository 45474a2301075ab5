using System;
using System.Collections.Generic;
using System.Globalization;
using Lordalix.Config;
using Lordalix.Logging;

namespace NetAppUtils
{
    /// <summary>
    /// The protocols a cluster's ONTAPI can be reached with.
    /// </summary>
    public enum Protocol
    {
        https,
        http
    }

    /// <summary>
    /// What the NetApp sensors share: the connection parameters, the logger, reading counter
    /// values and the error reply.
    /// </summary>
    public static class Utils
    {
        /// <summary>
        /// Registers the connection items beside those the sensor already added and parses args
        /// into them. A failed parse throws its error text followed by the help text.
        /// </summary>
        public static void LoadConfig(string[] args)
        {
            Config config = Config.Instance;
            config.Items.Add(new ConfigItem("Host", "host", "Cluster management host name or address", true, false));
            config.Items.Add(new ConfigItem("User", "user", "ONTAPI user name", true, false));
            config.Items.Add(new ConfigItem("Password", new[] { "password", "pae_password" }, "ONTAPI password (pae_password: Base64)", true));
            config.Items.Add(new ConfigItemInteger("Port", "port", "ONTAPI port (default 443)", 443) { Minimum = 1, Maximum = 65535 });
            config.Items.Add(new ConfigItemEnum<Protocol>("Protocol", "protocol", "https or http (default https)", (int)Protocol.https));
            config.Items.Add(new ConfigItem("LogFile", "logfile", "File that the calls are logged to", false, false));

            string errorText;
            if (!config.parseArguments(args, out errorText))
            {
                throw new ConfigException(errorText + Environment.NewLine + config.getHelpText());
            }
        }

        public static Logger CreateLogger(Config config)
        {
            return new Logger(config["LogFile"] as string);
        }

        public static T GetAs<T>(Dictionary<string, string> data, string key)
        {
            string value;
            return As<T>(data.TryGetValue(key, out value), value, key);
        }

        public static T GetAs<T>(Dictionary<string, object> data, string key)
        {
            object value;
            return As<T>(data.TryGetValue(key, out value), value, key);
        }

        /// <summary>
        /// Converts the value to T, so "42" reads as a long and "true" as a bool. A missing key
        /// throws with the key named.
        /// </summary>
        private static T As<T>(bool found, object value, string key)
        {
            if (!found)
            {
                throw new KeyNotFoundException(string.Format("The value {0} is missing.", key));
            }
            return (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Logs the exception where there is a logger and returns the text of the error reply.
        /// </summary>
        public static string HandleException(Exception exception, Logger logger)
        {
            if (logger != null)
            {
                logger.Log(exception.ToString());
            }
            return exception.Message;
        }
    }
}

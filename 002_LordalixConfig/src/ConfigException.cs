/*
 * Thrown for bad argument input; parseArgumentsFromCli catches it and collects its message.
 */
using System;

namespace Lordalix.Config
{
    public class ConfigException : Exception
    {
        public ConfigException(string message) : base(message) { }
        public ConfigException(string message, Exception innerException) : base(message, innerException) { }
    }
}

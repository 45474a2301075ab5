using System;
using System.IO;

namespace Lordalix.Logging
{
    /// <summary>
    /// Appends time-stamped lines to a log file. Without a file name nothing is written, so a
    /// sensor's standard output carries only its XML reply.
    /// </summary>
    public class Logger
    {
        private readonly string _fileName;

        public Logger(string fileName)
        {
            _fileName = fileName;
        }

        public void Log(string message)
        {
            if (!string.IsNullOrEmpty(_fileName))
            {
                File.AppendAllText(_fileName, string.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", DateTime.Now, message, Environment.NewLine));
            }
        }
    }
}

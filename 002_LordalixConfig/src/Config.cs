/*
 * Keeps one shared list of ConfigItem objects and fills their values from arguments of the form
 * -name=value. These arguments come either from the given args or, when the only argument is
 * -pipe, from standard input, one per line. parseArgument finds the item whose name list holds the
 * lowercased name, and that item's Parse stores the value. After all arguments are read, every
 * item's integrity check runs, so missing mandatory values and dependencies are reported together.
 * Items must be filled before parsing, because only registered names are recognised.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text;

namespace Lordalix.Config
{
    public class Config
    {
        private static Config _instance;
        /// <summary>
        /// Parameter names starting with this prefix carry a base64 value, which parseArgument
        /// decodes as UTF-8 before parsing. The test runs on the lowercased name, so -PAE_x also
        /// counts.
        /// </summary>
        internal const string BASE64_PREFIX = "pae_";

        public static Config Instance
        {
            get
            {
                if (_instance == null)
                {
                    _instance = new Config();
                }

                return _instance;
            }
        }

        private Config()
        {
            Items = new Collection<ConfigItem>();
        }

        public object this[string name]
        {
            get
            {
                // The lookup compares Name case-insensitively and returns the first match, so of
                // two items with the same name only the first is ever read.
                foreach (ConfigItem Item in Items)
                {
                    if (Item.Name.ToLower().Equals(name.ToLower()))
                    {
                        return Item.Value;
                    }
                }
                throw new IndexOutOfRangeException(string.Format("Could not find any Entry for the Key {0}", name));
            }
            set
            {
                // Assigns to every item whose Name matches, not just the first; an unknown name
                // changes nothing and raises no error.
                foreach (ConfigItem Item in Items)
                {
                    if (Item.Name.ToLower().Equals(name.ToLower()))
                    {
                        Item.Value = value;
                    }
                }
            }
        }

        public ICollection<ConfigItem> Items { get; private set; }

        public bool parseArguments(string[] args, out string errorText)
        {
            bool result = true;

            // Only an exact, sole -pipe switches to standard input. A -pipe among other arguments
            // is parsed like any other argument and rejected, because it has no '='.
            if (args.Length == 1 && args[0].Equals("-pipe"))
            {
                List<string> pipedArgs = parseArgumentsFromPipe();
                result = parseArgumentsFromCli(pipedArgs.ToArray(), out errorText);
            }
            else
            {
                result = parseArgumentsFromCli(args, out errorText);
            }

            return result;
        }
        
        public string[] prepareArguments(string[] args)
        {
            if (args.Length == 1 && args[0].Equals("-pipe"))
            {
                return parseArgumentsFromPipe().ToArray();
            }
            return args;
        }


        public bool parseArgumentsFromCli(string[] args, out string errorText)
        {
            errorText = string.Empty;
            bool result = true;
            // A bad argument does not stop the loop: each ConfigException message is collected,
            // joined with ' - ', and the result turns false, so every problem is reported at once.
            foreach (string paramString in args)
            {
                try
                {
                    result &= parseArgument(paramString);
                }
                catch (ConfigException ex)
                {
                    if (!string.IsNullOrEmpty(errorText))
                    {
                        errorText += " - ";
                    }

                    errorText += ex.Message;
                    result = false;
                }
            }
            string integrityErrorText;
            // Runs even when arguments failed, and its text is appended with no separator after
            // the parse errors.
            result &= checkIntegrity(out integrityErrorText);
            errorText += integrityErrorText;
            return result;
        }


        public List<string> parseArgumentsFromPipe()
        {
            string line;
            List<string> parameterList = new List<string>();
            // Reading stops at end of input or at a line holding only the ASCII
            // end-of-transmission character (code 4). Lines are kept exactly as read, without
            // trimming.
            while ((line = Console.ReadLine()) != null && line != ((char)4).ToString())
            {
                parameterList.Add(line);
            }
            return parameterList;
        }

        private bool parseArgument(string arg)
        {
            // The shortest accepted form is four characters, such as -a=b; anything without a
            // leading dash or an '=' is rejected here.
            if (arg.Length < 4 || arg[0] != '-' || arg.IndexOf('=') == -1)
            {
                throw new ConfigException(string.Format("Argument {0} is invalid.", arg));
            }

            // The name is the text between the dash and the first '=', lowercased to match the
            // lowercased ParameterNameList. For -Port=8080 the '=' is at index 5, so Substring(1,
            // 4) gives port. Further '=' characters, such as base64 padding, stay in the value.
            string ParameterName = arg.Substring(1, arg.IndexOf('=') - 1).ToLower();

            if (ParameterName.Length == 0)
            {
                throw new ConfigException(string.Format("Argument {0} is invalid.", arg));
            }

            // Items are searched in registration order, and the first item listing the name takes
            // the value. ActualParameterName is set before the value is checked, so it is recorded
            // even when the value is empty.
            foreach (ConfigItem Item in Items)
            {
                if (Item.ParameterNameList.Contains(ParameterName))
                {
                    Item.ActualParameterName = ParameterName;
                    string value = arg.Substring(arg.IndexOf('=') + 1).Trim();
                    if (value.Length > 0)
                    {
                        if (ParameterName.StartsWith(BASE64_PREFIX))
                        {
                            try
                            {
                                value = Encoding.UTF8.GetString(Convert.FromBase64String(value));
                            }
                            catch
                            {
                                throw new ConfigException(string.Format("Failed to decode parameter {0}={1}", ParameterName, value));
                            }
                        }
                        return Item.Parse(value);
                    }
                    else
                    {
                        throw new ConfigException(string.Format("Argument {0} does not specify a value.", arg));
                    }
                }
            }

            throw new ConfigException(string.Format("Unknown Parametername {0}", ParameterName));
        }

        public string WindowsUser
        {
            get { return Environment.GetEnvironmentVariable("prtg_windowsuser"); }
        }

        public string WindowsDomain
        {
            get { return Environment.GetEnvironmentVariable("prtg_windowsdomain"); }
        }

        public string WindowsPassword
        {
            get { return Environment.GetEnvironmentVariable("prtg_windowspassword"); }
        }

        private bool checkIntegrity(out string errorText)
        {
            bool result = true;
            errorText = string.Empty;
            foreach (ConfigItem Item in Items)
            {
                string IntegrityErrorText = "";
                result &= Item.checkIntegrity(out IntegrityErrorText);
                errorText += IntegrityErrorText;
            }

            return result;
        }

        public string getHelpText()
        {
            string Mandatory = "";
            string Optional = "";
            foreach (ConfigItem Item in Items)
            {
                string Line = "-" + Item.ParameterNameList[0] + "\t\t" + Item.Description + Environment.NewLine;
                if (Item.IsMandatory)
                {
                    Mandatory += Line;
                }
                else
                {
                    Optional += Line;
                }
            }

            return "Mandatory Parameter:" + Environment.NewLine + Mandatory + Environment.NewLine + "Optional Parameter:" + Environment.NewLine + Optional;
        }

        public override string ToString()
        {
            var result = new System.Text.StringBuilder();
            result.AppendLine("Config:");
            foreach(var item in Items)
            {
                result.AppendLine(item.ToString());
            }
            return result.ToString();
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;

namespace Lordalix.Config
{
    /// <summary>
    /// Base item that keeps the argument as a plain string.
    /// </summary>
    public class ConfigItem
    {

        /// <summary>
        /// Parameter names are stored lower-case to match the lower-cased names parsed from
        /// arguments. Values are masked in ToString unless isSecret is false.
        /// </summary>
        public ConfigItem(string name, string parameterName, string description, bool isMandatory, bool isSecret = true)
        {
            Name = name;
            ParameterNameList = new List<string>();
            ParameterNameList.Add(parameterName.ToLower());
            Description = description;
            IsMandatory = isMandatory;
            Dependencies = new List<ConfigItem>();
            IsSecret = isSecret;
        }


        public ConfigItem(string name, IEnumerable<string> parameterNameList, string description, bool isMandatory, bool isSecret = true)
        {
            Name = name;
            ParameterNameList = new List<string>();
            foreach (var param in parameterNameList)
            {
                ParameterNameList.Add(param.ToLower());
            }
            Description = description;
            IsMandatory = isMandatory;
            Dependencies = new List<ConfigItem>();
            IsSecret = isSecret; 
        }


        /// <summary>
        /// The default makes Value non-null. The mandatory check then passes, and Dependencies are
        /// enforced even when the parameter was never given.
        /// </summary>
        public ConfigItem(string name, string parameterName, string description, object defaultValue)
            : this(name, parameterName, description, false)
        {
            this.Value = defaultValue;
        }


        /// <summary>
        /// "as string" yields null for int or enum values, so a non-secret one prints as "Name = ".
        /// </summary>
        public override string ToString()
        {
            return Name + " = " + (IsSecret ? "***" : Value as string);
        }


        /// <summary>
        /// The Name of the Config Parameter
        /// </summary>
        public virtual string Name { get; protected set; }
        /// <summary>
        /// The Actual Value of the Parameter
        /// </summary>
        public virtual object Value { get; set; }
        /// <summary>
        /// All possible Names for the Parameter
        /// </summary>
        public virtual List<string> ParameterNameList { get; protected set; }
        /// <summary>
        /// The exact Parametername given to the executable.
        /// </summary>
        public virtual string ActualParameterName { get; set; }
        /// <summary>
        /// A Description for the help screen.
        /// </summary>
        public virtual string Description { get; protected set; }
        /// <summary>
        /// Indicates wether or not a parameter is mandatory.
        /// </summary>
        public virtual bool IsMandatory { get; protected set; }
        /// <summary>
        /// Is this Parametervalue secret? Used for Debug purpose
        /// </summary>
        public virtual bool IsSecret { get; protected set; } = true;
        /// <summary>
        /// Defines wehter other Parameters are needed if this Parameter is given. Ie. Username and Password
        /// </summary>
        public virtual IList<ConfigItem> Dependencies { get; protected set; }


        /// <summary>
        /// Returns false only for null or empty input. parseArgument never passes an empty value.
        /// </summary>
        internal virtual bool Parse(string Argument)
        {
            if (string.IsNullOrEmpty(Argument))
            {
                return false;
            }

            Value = Argument;
            return true;
        }


        /// <summary>
        /// force treats the item as mandatory, which is how a dependency is checked.
        /// </summary>
        public virtual bool checkIntegrity(out string errorText, bool force = false)
        {
            errorText = string.Empty;
            bool result = true;

            // | binds tighter than &&, so this reads (IsMandatory | force) && Value == null.
            if (IsMandatory | force && Value == null)
            {
                result = false;
                errorText += string.Format("Missing mandatory parameter ({0}) (-{1}=)\r\n", Name, string.Join("|", ParameterNameList));
            }

            // Dependencies are checked only when this item has a value. Their own dependencies are
            // checked in turn.
            if (Value != null)
            {
                foreach (ConfigItem DependantItem in Dependencies)
                {
                    string DependantErrorText;
                    if (!DependantItem.checkIntegrity(out DependantErrorText, true))
                    {
                        result = false;
                        errorText += string.Format("Missing dependancies for {0}:\r\n{1}", Name, DependantErrorText);
                    }
                }
            }
            return result;
        }

    }
}

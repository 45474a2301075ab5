/*
 * A config item whose value must be a name of the enum type T. Parse turns the text into the enum
 * value, and enumValue casts the stored value back to T.
 */
using System;

namespace Lordalix.Config
{
    public class ConfigItemEnum<T> : ConfigItem
    {

        public ConfigItemEnum(string name, string[] parameterNameList, string description, bool isMandatory)
            : base(name, parameterNameList, description, isMandatory)
        {
        }

        public ConfigItemEnum(string name, string parameterName, string description, bool isMandatory)
            : base(name, parameterName, description, isMandatory)
        {
        }

        public ConfigItemEnum(string name, string parameterName, string description, int defaultValue)
            : base(name, parameterName, description, defaultValue)
        {
        }

        internal override bool Parse(string value)
        {
            // With a string, Enum.IsDefined matches names only and is case-sensitive, so numeric
            // text such as 1, or a name in different case, is rejected.
            if (Enum.IsDefined(typeof(T), value))
            {
                Value = Enum.Parse(typeof(T), value);
            }
            else
            {
                string EnumValueList = "";
                foreach (string EnumValue in Enum.GetNames(typeof(T)))
                {
                    EnumValueList += EnumValue + " | ";
                }
                // Cuts the trailing ' | ' (three characters), so the list reads like Red | Green.
                EnumValueList = EnumValueList.Substring(0, EnumValueList.Length - 3);
                throw new ConfigException(string.Format("The value for Parameter {0} is invalid. Valid values are: {1}", Name, EnumValueList));
            }

            return true;
        }

        public T enumValue
        {
            get
            {
                return (T)Value;
            }
        }
    }
}

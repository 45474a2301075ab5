/*
 * A config item that parses its value as an int under en-US number rules and, when Minimum or
 * Maximum is set, rejects values outside that inclusive range.
 */
using System.Linq;

namespace Lordalix.Config
{
    public class ConfigItemInteger : ConfigItem
    {

        public ConfigItemInteger(string name, string[] parameterNameList, string description, bool isMandatory)
            : base(name, parameterNameList, description, isMandatory)
        {
            Minimum = null;
            Maximum = null;
        }

        public ConfigItemInteger(string name, string parameterName, string description, bool isMandatory)
            : base(name, parameterName, description, isMandatory)
        {
            Minimum = null;
            Maximum = null;
        }

        public ConfigItemInteger(string name, string parameterName, string description, int defaultValue)
            : base(name, parameterName, description, defaultValue)
        {
            Minimum = null;
            Maximum = null;
        }

        /// <summary>
        /// Null means no bound on that side. The constructors leave both null, so bounds are set
        /// after construction.
        /// </summary>
        public int? Minimum { get; set; }
        public int? Maximum { get; set; }

        internal override bool Parse(string value)
        {
            int result;
            // NumberStyles.Any accepts forms such as 1,000, $5, (5) as -5, and 5.0; 5.5 fails
            // because an int cannot hold the fraction.
            if (int.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.GetCultureInfo("en-US").NumberFormat, out result))
            {
                Value = result;
            }
            else
            {
                throw new ConfigException(string.Format("Integer exspected for Parameter {0}.", Name));
            }

            // && binds tighter than ||, so this tests for below a set Minimum or above a set
            // Maximum. With bounds 1 and 10, 0 throws and 10 passes.
            if (Minimum != null && ((int)Value < Minimum) || Maximum != null && ((int)Value > Maximum))
            {
                throw new ConfigException(string.Format("Value for Parameter {0} is too high. The value must be between {1} and {2}", Name, Minimum, Maximum));
            }

            return true;
        }
    }
}

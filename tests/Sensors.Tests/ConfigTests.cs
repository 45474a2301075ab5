/*
 * Runs Config.parseArguments against hand-built items and checks both the parsed values and the
 * exact error and help texts. Config.Instance is shared, so every fact first clears the items and
 * then registers only what it needs. Together the facts cover name matching, value trimming,
 * several error kinds and their joining, reading arguments from standard input with -pipe, Base64
 * aliases, dependencies, integer bounds, enum names and the layout of the help text.
 */
using System;
using System.IO;
using Lordalix.Config;
using Xunit;

namespace Sensors.Tests
{
    /// <summary>
    /// Config is a process-wide singleton, so its tests stay in this one class and each starts
    /// with no items.
    /// </summary>
    public class ConfigTests
    {
        private enum Protocol { https, http }

        private readonly Config _config = Config.Instance;

        public ConfigTests()
        {
            // xUnit creates a new instance for each fact, so this runs before every test. Without
            // it, items left from other facts would be reported as missing mandatory parameters or
            // would hide unknown ones.
            _config.Items.Clear();
        }

        [Fact]
        public void ParsesNameValueArguments()
        {
            _config.Items.Add(new ConfigItem("Host", "host", "Host", true));
            _config.Items.Add(new ConfigItem("Filter", "filter", "Filter", false));

            // "-HOST= server1 " shows that names match regardless of case and that values are
            // trimmed. "-filter=a=b" shows that only the first '=' separates the name from the
            // value.
            Assert.True(_config.parseArguments(new[] { "-HOST= server1 ", "-filter=a=b" }, out string error), error);
            Assert.Equal("server1", _config["host"]);
            Assert.Equal("a=b", _config["FILTER"]);
        }

        [Fact]
        public void JoinsTheErrorsOfInvalidUnknownAndEmptyArguments()
        {
            _config.Items.Add(new ConfigItem("Host", "host", "Host", false));

            Assert.False(_config.parseArguments(new[] { "host=x", "-port=1", "-host= " }, out string error));
            // The errors are reported in argument order and joined by " - ". An argument without a
            // leading dash is invalid, an unregistered name is unknown, and a value that is blank
            // after trimming is empty. The last message still quotes the untrimmed argument.
            Assert.Equal("Argument host=x is invalid. - Unknown Parametername port - Argument -host=  does not specify a value.", error);
        }

        [Fact]
        public void PipeTakesTheArgumentsFromStandardInput()
        {
            _config.Items.Add(new ConfigItem("Host", "host", "Host", true));
            Console.SetIn(new StringReader("-host=piped\n\u0004\n-ignored=1\n"));

            Assert.True(_config.parseArguments(new[] { "-pipe" }, out string error), error);
            Assert.Equal("piped", _config["host"]);
        }

        [Fact]
        public void DecodesBase64UnderThePaePrefix()
        {
            var password = new ConfigItem("Password", new[] { "password", "pae_password" }, "Password", true);
            _config.Items.Add(password);

            Assert.True(_config.parseArguments(new[] { "-pae_password=c2VjcmV0PQ==" }, out string error), error);
            Assert.Equal("secret=", password.Value);
            // ActualParameterName records which alias supplied the value.
            Assert.Equal("pae_password", password.ActualParameterName);
            // "%%%" is not Base64, so decoding fails and parsing returns false.
            Assert.False(_config.parseArguments(new[] { "-pae_password=%%%" }, out error));
            Assert.Equal("Failed to decode parameter pae_password=%%%", error);
        }

        [Fact]
        public void ReportsMissingMandatoryItemsAndDependencies()
        {
            var user = new ConfigItem("User", "user", "User", false);
            var password = new ConfigItem("Password", "password", "Password", false);
            user.Dependencies.Add(password);
            _config.Items.Add(new ConfigItem("Host", "host", "Host", true));
            _config.Items.Add(user);
            _config.Items.Add(password);

            Assert.False(_config.parseArguments(new[] { "-user=admin" }, out string error));
            // The missing mandatory Host is reported first. The dependency block for User follows,
            // because User was given and Password was not. Each line ends in \r\n.
            Assert.Equal("Missing mandatory parameter (Host) (-host=)\r\nMissing dependancies for User:\r\nMissing mandatory parameter (Password) (-password=)\r\n", error);
        }

        [Fact]
        public void IntegerItemsKeepToTheirBounds()
        {
            var port = new ConfigItemInteger("Port", "port", "Port", 443) { Minimum = 1, Maximum = 65535 };
            _config.Items.Add(port);

            Assert.True(_config.parseArguments(new[] { "-port=65535" }, out string error), error);
            Assert.Equal(65535, port.Value);
            // 0 lies outside the bounds of 1 to 65535, and 1.5 is not an integer; both make
            // parsing fail.
            Assert.False(_config.parseArguments(new[] { "-port=0" }, out error));
            Assert.Equal("Value for Parameter Port is too high. The value must be between 1 and 65535", error);
            Assert.False(_config.parseArguments(new[] { "-port=1.5" }, out error));
            Assert.Equal("Integer exspected for Parameter Port.", error);
        }

        [Fact]
        public void EnumItemsTakeOnlyTheirNames()
        {
            var protocol = new ConfigItemEnum<Protocol>("Protocol", "protocol", "Protocol", (int)Protocol.https);
            _config.Items.Add(protocol);

            Assert.True(_config.parseArguments(new[] { "-protocol=http" }, out string error), error);
            Assert.Equal(Protocol.http, protocol.enumValue);
            // Enum values are matched case-sensitively, so "HTTP" fails, unlike the parameter
            // names in the first fact.
            Assert.False(_config.parseArguments(new[] { "-protocol=HTTP" }, out error));
            Assert.Equal("The value for Parameter Protocol is invalid. Valid values are: https | http", error);
        }

        [Fact]
        public void HelpListsMandatoryBeforeOptionalItems()
        {
            _config.Items.Add(new ConfigItem("Log", "log", "Log file", false));
            _config.Items.Add(new ConfigItem("Host", new[] { "host", "h" }, "Host name", true));
            string nl = Environment.NewLine;

            // Host is listed first although it was added second, because mandatory items come
            // first. Only its first alias, host, is printed, and h is not.
            Assert.Equal($"Mandatory Parameter:{nl}-host\t\tHost name{nl}{nl}Optional Parameter:{nl}-log\t\tLog file{nl}", _config.getHelpText());
        }
    }
}

/*
 * Checks the PRTG XML that Prtg and PrtgMeta write. The output is a byte-order mark, the
 * declaration, "\n" line ends and two-space indentation. Named results are written with channel
 * and numbered ones with channelid. A float value adds <float>1</float>. The error form replaces
 * every result with error 1 and the text.
 */
using System.Globalization;
using Lordalix.Xml;
using Xunit;

namespace Sensors.Tests
{
    public class XmlTests
    {
        private const string Declaration = "\uFEFF<?xml version=\"1.0\" encoding=\"utf-8\"?>\n";

        [Fact]
        public void PrintsNamedAndNumberedResults()
        {
            // Under de-DE, 1.5 would print as "1,5". The asserted "1.5" shows that values are
            // written independent of the culture.
            CultureInfo.CurrentCulture = new CultureInfo("de-DE");
            var prtg = new Prtg("OK");
            prtg.Results.Add(new Result("Load", 1.5) { Unit = UnitType.Custom, CustomUnit = "Jobs", ShowChartFalse = true, LimitMaxWarning = 2.5, LimitMode = true });
            // A long value writes no float element, unlike the double 1.5 above.
            prtg.AddResult(7, 42L);
            prtg.Results[1].Mode = ModeType.Difference;

            Assert.Equal(Declaration + @"<prtg>
  <result>
    <channel>Load</channel>
    <unit>Custom</unit>
    <customunit>Jobs</customunit>
    <showchart>0</showchart>
    <limitmaxwarning>2.5</limitmaxwarning>
    <limitmode>1</limitmode>
    <value>1.5</value>
    <float>1</float>
  </result>
  <result>
    <channelid>7</channelid>
    <mode>Difference</mode>
    <value>42</value>
  </result>
  <text>OK</text>
</prtg>", prtg.ToString());
        }

        [Fact]
        public void ErrorFormLeavesTheResultsOut()
        {
            var prtg = new Prtg("Host unreachable", true);
            // This result is dropped because the error form writes only error and text.
            prtg.AddResult("Load", 1L);

            Assert.Equal(Declaration + "<prtg>\n  <error>1</error>\n  <text>Host unreachable</text>\n</prtg>", prtg.ToString());
        }

        [Fact]
        public void RefusesDifferenceModeWithAFloatValue()
        {
            var prtg = new Prtg("OK");
            prtg.Results.Add(new Result("Traffic", 1.5) { Mode = ModeType.Difference });

            // The conflict is not thrown. ToString reports it as an error reply that names the
            // channel.
            Assert.Equal(Declaration + "<prtg>\n  <error>1</error>\n  <text>On Traffic: ModeType.Difference can not be combined with float values.</text>\n</prtg>", prtg.ToString());
        }

        [Fact]
        public void PrintsMetaItemsOrTheirErrorForm()
        {
            var meta = new PrtgMeta();
            var item = new MetaItem();
            item.Properties["Channel.Name"] = "Channel1.1";
            item.Properties["Parent.Name"] = "Channel1";
            meta.Items.Add(item);

            Assert.Equal(Declaration + "<prtg>\n  <item>\n    <Channel.Name>Channel1.1</Channel.Name>\n    <Parent.Name>Channel1</Parent.Name>\n  </item>\n</prtg>", meta.ToString());
            // Setting Error on the same PrtgMeta switches its output to the error form and drops
            // the items.
            meta.Error = true;
            meta.Msg = "No channels";
            Assert.Equal(Declaration + "<prtg>\n  <error>1</error>\n  <text>No channels</text>\n</prtg>", meta.ToString());
        }
    }
}

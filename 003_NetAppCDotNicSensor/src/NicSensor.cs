/*
 * Reads one network port's counters from a NetApp ONTAP server and prints them as a PRTG sensor
 * result. Main loads the config, which must include a "uuid" item, then creates the logger and
 * server and builds the channels. Any exception raised along the way becomes an error result
 * instead, so output is always printed.
 */
using System;
using NetAppOntapAPI;
using Lordalix.Config;
using Lordalix.Logging;
using Lordalix.Xml;
using static NetAppUtils.Utils;

namespace NetAppCDotNicSensor
{
    class NicSensor
    {
        private static Config _config;
        private static Logger _logger;
        private static NetAppServer _server;

        private static Config LoadConfig(string[] args)
        {
            // Registers the uuid item before the shared loader parses args, so the loader can read
            // it.
            Config.Instance.Items.Add(new ConfigItem("UUID", "uuid", "Nic UUID", true, true));
            NetAppUtils.Utils.LoadConfig(args);
            return Config.Instance;
        }

        private static Prtg CreateResult()
        {
            var prtg = new Prtg("OK");
            var nicId = _config["uuid"] as string;
            var data = _server.getNicCounter(nicId);

            // These counters keep growing, so channels 0–3 report the change between readings;
            // channel 4 stays a raw value.
            prtg.Results.Add(new Result(0, GetAs<long>(data, "tx_bytes")) { Mode = ModeType.Difference });
            prtg.Results.Add(new Result(1, GetAs<long>(data, "rx_bytes")) { Mode = ModeType.Difference });
            prtg.Results.Add(new Result(2, GetAs<long>(data, "tx_errors")) { Mode = ModeType.Difference });
            prtg.Results.Add(new Result(3, GetAs<long>(data, "rx_errors")) { Mode = ModeType.Difference });
            prtg.AddResult(4, GetAs<long>(data, "link_up_to_downs"));
            // && binds tighter than ||, so version 9.2 and later get the health channel: 9.1 is
            // skipped and 10.0 is included.
            if (_server.VersionGeneration == 9 && _server.VersionMajor >= 2 || _server.VersionGeneration > 9)
            {
                // 3 means health-status was absent, 1 means healthy, and 2 means any other status.
                var health = 3;
                if (_server.GetPhysicalPortInfo(nicId).TryGetValue("health-status", out var status))
                {
                    health = status.Equals("healthy") ? 1 : 2;
                }

                prtg.AddResult(5, health);
            }
                
            return prtg;
        }

        static void Main(string[] args)
        {
            Prtg prtg;

            try
            {
                _config = LoadConfig(args);
                _logger = NetAppUtils.Utils.CreateLogger(_config);
                _server = new NetAppServer(_config, ref _logger);

                prtg = CreateResult();
            }
            catch (Exception exception)
            {
                // _logger is still null if the failure came before it was created.
                prtg = new Prtg(HandleException(exception, _logger), true);
            }


            prtg.Print(null);
            if (System.Diagnostics.Debugger.IsAttached)
            {
                Console.ReadLine();
            }
        }
    }
}

/*
 * Reads an interface UUID from the command-line config, fetches that interface's counters and
 * details from a NetApp server, and prints them as a PRTG sensor result. Main sets the config,
 * logger and server fields in that order, because each step uses the one before it. CreateResult
 * then reads those static fields. Any exception becomes an error result instead, and output is
 * printed either way.
 */
using Lordalix.Config;
using Lordalix.Xml;
using Lordalix.Logging;
using System;
using NetAppOntapAPI;
using System.Collections.Generic;
using System.Diagnostics;
using NetAppUtils;

namespace NetAppCDotLifSensor {
	class LifSensor {
		private static Config _config;
		private static Logger _logger;
		private static NetAppOntapAPI.NetAppServer _server;
		
		static Config LoadConfig(string[] args) {
			// The UUID item is registered before the shared loader parses args, so CreateResult
			// can read it back under the key "uuid".
			Config.Instance.Items.Add(new ConfigItem("UUID", "uuid", "Nic UUID", true, true));
			NetAppUtils.Utils.LoadConfig(args);
			return Config.Instance;
		}

		static Prtg CreateResult() {
			Prtg prtg = new Prtg("OK");
			string uuid = _config["uuid"] as string;
			Dictionary<string, string> ifCounters = _server.GetLifCounter(uuid);

			// Traffic
			prtg.Results.Add(new Result(channelId: 0, value: Utils.GetAs<long>(ifCounters, "sent_data")) { Mode = ModeType.Difference});
			// Difference mode makes each channel report the change between readings rather than the
			// raw total.
			prtg.Results.Add(new Result(channelId: 1, value: Utils.GetAs<long>(ifCounters, "recv_data")) { Mode = ModeType.Difference});

			// Packets
			prtg.Results.Add(new Result(channelId: 2, value: Utils.GetAs<long>(ifCounters, "sent_packet")) { Mode = ModeType.Difference});
			prtg.Results.Add(new Result(channelId: 3, value: Utils.GetAs<long>(ifCounters, "recv_packet")) { Mode = ModeType.Difference});

			// Error
			prtg.Results.Add(new Result(channelId: 4, value: Utils.GetAs<long>(ifCounters, "sent_errors")) { Mode = ModeType.Difference});
			prtg.Results.Add(new Result(channelId: 5, value: Utils.GetAs<long>(ifCounters, "recv_errors")) { Mode = ModeType.Difference});

			// The interface lookup needs the instance name returned by the counter call, so it has
			// to come after that call.
			Dictionary<string, object> nic = _server.GetNetworkInterfaceInfo(ifCounters["instance_name"]);
			bool is_home = Utils.GetAs<bool>(nic, "is-home");
			// Channel 6 reports 1 when the interface is on its home port and 2 otherwise.
			prtg.AddResult(6, is_home ? 1 : 2);

			prtg.Text = $"OK - Current port: {ifCounters["current_port"]}";

			return prtg;
		}

		static void Main(string[] args) {
			Prtg prtg;
			try {
				_config = LoadConfig(args);
				_logger = Utils.CreateLogger(_config);
				_server = new NetAppOntapAPI.NetAppServer(_config, ref _logger);

				prtg = CreateResult();
			} catch (Exception e) {
				// Create xml error message
				prtg = new Prtg(Utils.HandleException(e, _logger), true);
			}

			// Reached on both the success path and the error path.
			prtg.Print();

			// Do this so that you can view the results if you start the console via debugging
			if (Debugger.IsAttached)
				Console.ReadLine();
		}
	}
}

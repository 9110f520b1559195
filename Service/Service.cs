using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Text;
using System.Threading;
using System.Xml.Serialization;
using Cylerio.Encryption;
using Cylerio.XMark.Plugins;

namespace Cylerio.XMark.Services
{
	/// <summary>
	/// The X-Mark service: publishes the managers of the server plug-ins over remoting on TCP
	/// 7072, under the service password, until the host's Kill file appears in its folder.
	/// </summary>
	public class Service
	{
		/// <summary>
		/// The text in letters alone, so that it can stand in an address: each character as four
		/// letters 'a' to 'p', one for each four bits.
		/// </summary>
		public static string AlphaEncode(string text)
		{
			StringBuilder sb = new StringBuilder();
			foreach (char c in text)
				for (int shift = 12; shift >= 0; shift -= 4)
					sb.Append((char)('a' + ((c >> shift) & 15)));
			return sb.ToString();
		}

		public static void Main()
		{
			string folder = AppDomain.CurrentDomain.BaseDirectory;
			StreamReader inStream = new StreamReader(Path.Combine(folder, "Password.xml"));
			string password = (string)new XmlSerializer(typeof(string)).Deserialize(inStream);
			inStream.Close();
			password = AlphaEncode(new BlowfishSimple("BLOWFISH_KEY_PLACEHOLDER").Decrypt(password));

			// The tests are served from the start, whichever client comes first; the Tune-Up
			// screen loads the tweaks itself.
			PluginManager tests = new PluginManager();
			tests.LoadPlugins("Plugins\\Server\\Tests", false);
			// Published before the port opens, so that no client finds the port without them.
			RemotingServices.Marshal(new PluginManager(), "XMark/Plugins/Server/Tune/" + password);
			RemotingServices.Marshal(tests, "XMark/Plugins/Server/Tests/" + password);
			TcpChannel channel = new TcpChannel(7072);
			ChannelServices.RegisterChannel(channel, false);

			// The host deletes Kill soon after it sees it, so its creation is watched as well.
			ManualResetEvent killed = new ManualResetEvent(false);
			FileSystemWatcher watcher = new FileSystemWatcher(folder, "Kill");
			watcher.Created += delegate { killed.Set(); };
			watcher.EnableRaisingEvents = true;
			while (!File.Exists(Path.Combine(folder, "Kill")) && !killed.WaitOne(500))
			{
			}
			watcher.Dispose();
			ChannelServices.UnregisterChannel(channel);
		}
	}
}

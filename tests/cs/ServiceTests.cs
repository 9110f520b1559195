/*
 * Runs the service host's Main inside this process and, through it, a separate service process. It
 * then checks the host's files, tray icon and notifier, and reaches the service's plug-in managers
 * over .NET remoting on TCP 7072. The host's type is found by name, and its fields and private
 * click handlers are reached by reflection. RunHost drives the host's message loop with a timer
 * that calls a step on each tick and creates a Kill file when a step fails. RunService builds on
 * it to start the service, wait for its port, run a body and stop everything.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Remoting;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Serialization;
using Cylerio.Encryption;
using Cylerio.NETXP.Utility;
using Cylerio.XMark.Engine;
using Cylerio.XMark.Plugins;
using Cylerio.XMark.Services;
using Xunit;

namespace CSTests
{
    // XMHost runs here, in its own folder (the tests' one, which holds Service.exe and
    // Password.xml too); the service it starts listens on TCP 7072, which must be free.
    public class ServiceTests
    {
        /// <summary>
        /// Type.GetType returns null if XMHost cannot be found, and every helper below would then
        /// fail.
        /// </summary>
        static readonly Type Startup = Type.GetType("Cylerio.XMark.Host.Startup, XMHost");

        /// <summary>
        /// Reads a public static field of the host.
        /// </summary>
        static object Field(string name) => Startup.GetField(name).GetValue(null);

        /// <summary>
        /// Calls a private static event handler with a null sender and empty arguments, as a click
        /// would.
        /// </summary>
        static void Handler(string name) =>
            Startup.GetMethod(name, BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { null, EventArgs.Empty });

        // Runs the host's Main as a fresh start; step(n) runs every 200 ms inside its message
        // loop. A failing step stops the host as its Stop item does and is thrown afterwards.
        static void RunHost(Action<int> step)
        {
            // A host starts with these fields as declared; the last test's host may have left the service marked as running.
            Startup.GetField("killed").SetValue(null, false);
            Startup.GetField("processStarted").SetValue(null, false);
            Startup.GetField("settings").SetValue(null, new ServiceSettings());
            Exception error = null;
            int n = 0;
            // A Forms timer fires on the thread running Main's message loop, so each step runs
            // inside the host.
            System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
            timer.Interval = 200;
            timer.Tick += delegate
            {
                try
                {
                    // After 150 ticks, about 30 seconds, the run counts as hung.
                    if (n > 150)
                        throw new TimeoutException("XMHost did not stop");
                    step(n++);
                }
                catch (Exception e)
                {
                    // Only the first error is kept. Later ones are dropped.
                    error = error ?? e;
                    // A Kill file in the current directory makes the host stop itself. It is
                    // rewritten on every failing tick until Main returns.
                    File.CreateText("Kill").Close();
                    // If the host is still running about ten ticks past the timeout, the message
                    // loop is ended directly.
                    if (n++ > 160)
                        Application.Exit();
                }
            };
            timer.Start();
            // Main blocks until the host's message loop ends.
            Startup.GetMethod("Main").Invoke(null, null);
            timer.Dispose();
            // The exception is rethrown wrapped, so the failing step's exception survives as the
            // inner one.
            if (error != null)
                throw new Exception(error.Message, error);
        }

        static PluginManager Reach(string kind, string password)
        {
            // GetObject only builds a proxy and does not contact the service. A wrong password
            // therefore surfaces when a member such as Plugins is first used.
            return (PluginManager)Activator.GetObject(typeof(PluginManager),
                "tcp://127.0.0.1:7072/XMark/Plugins/Server/" + kind + "/" + Service.AlphaEncode(password));
        }

        internal static bool Open()
        {
            try
            {
                // A successful connect means something is listening on the port.
                new TcpClient("127.0.0.1", 7072).Close();
                return true;
            }
            catch (SocketException)
            {
                return false;
            }
        }

        // Starts the service through the host's handler, runs use on it, then stops it with the
        // host's Stop item; the service and the host end.
        internal static void RunService(string startHandler, Action use)
        {
            // The port is checked first, so the test never talks to another service already using
            // it.
            Assert.False(Open(), "TCP port 7072 is in use (another X-Mark service?); the service tests need it free.");
            Process service = null;
            try
            {
                RunHost(n =>
                {
                    if (n == 0)
                    {
                        // Step 0 starts the service and keeps its process for the waits below.
                        Handler(startHandler);
                        service = (Process)Field("process");
                    }
                    else if (n == 1)
                    {
                        // The service publishes its managers before it opens the port.
                        for (int i = 0; !Open(); i++)
                        {
                            // Gives up after 50 tries, about ten seconds.
                            if (i == 50)
                                throw new TimeoutException("The service did not open TCP port 7072.");
                            Thread.Sleep(200);
                        }
                        use();
                        // The host's Stop item must end both the service and the host's loop,
                        // which returns RunHost.
                        Handler("stopItem_Click");
                    }
                });
                // After a clean stop, the service has exited within ten seconds, and the host has
                // removed its Kill and lock files, hidden its tray icon and left its notifier on
                // the stopped message.
                Assert.True(service.WaitForExit(10000));
                Assert.False(File.Exists("Kill"));
                Assert.False(File.Exists("XMHost.lock"));
                Assert.False(((NotifyIcon)Field("ni")).Visible);
                Assert.Equal("The XMark service has stopped.", typeof(TaskbarNotifier).GetField("text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Field("tn")));
            }
            finally
            {
                // A service still running after five seconds is killed, so it cannot hold the port
                // for the next test.
                if (service != null && !service.WaitForExit(5000))
                    service.Kill();
            }
        }

        [Fact]
        public void HostStartsAndWritesItsHeartbeatEachTick()
        {
            Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"));
            // The settings file turns notifications off, so the notifier stays hidden for this
            // whole run.
            ServiceSettings quiet = new ServiceSettings();
            quiet.ShowNotifications = false;
            string settings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "ServiceSettings.xml");
            Utility.Serialize(quiet, settings, false);
            // A Kill file left before the start does not stop the host. It keeps running until
            // tick 12, when a fresh Kill ends it.
            File.CreateText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Kill")).Close();
            string beats = null;
            try
            {
                RunHost(n =>
                {
                    if (n == 12)
                    {
                        // The file is opened with ReadWrite sharing because the host keeps the
                        // lock file open and writes to it.
                        using (StreamReader r = new StreamReader(new FileStream("XMHost.lock", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                            beats = r.ReadToEnd();
                        File.CreateText("Kill").Close();
                    }
                });
            }
            finally
            {
                File.Delete(settings);
            }
            // After twelve ticks, about 2.4 seconds, the lock file holds at least two heartbeat
            // lines.
            Assert.StartsWith("XMHOST" + Environment.NewLine + "XMHOST" + Environment.NewLine, beats);
            Assert.False(File.Exists("XMHost.lock"));
            Assert.False(File.Exists("Kill"));
            Assert.False(((TaskbarNotifier)Field("tn")).Visible);
        }

        [Fact]
        public void StartServiceFromTheMenuReachesTheTweaksAndStopEndsIt()
        {
            // The real server tweak plug-ins are taken from the shared bin folder, five levels
            // above the test output.
            string tweaks = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../bin/XMark/Plugins/Server/Tune"));
            RunService("startItem_Click", () =>
            {
                PluginManager manager = Reach("Tune", "xmark");
                manager.LoadPlugins(tweaks, true);
                // All six tweaks in that folder load into the remote manager.
                Assert.Equal(6, manager.Plugins.Count);
                Assert.Contains(manager.Plugins.Cast<ITuneUp>(), t => t.Name == "Startup and Shutdown");
                // A second start while the service runs does nothing.
                Process service = (Process)Field("process");
                // The double-click handler also starts the service, but while one runs it keeps
                // the same process.
                Handler("ni_DoubleClick");
                Assert.Same(service, Field("process"));
            });
        }

        [Fact]
        public void TheServiceServesItsTestsFromItsStartAndAWrongPasswordDoesNotReachThem()
        {
            RunService("ni_DoubleClick", () =>
            {
                // The tests manager already holds its plug-ins from the service's start, without
                // any LoadPlugins call.
                Assert.Equal(new[] { "Processor/Integer Math" }, Reach("Tests", "xmark").Plugins.Cast<ITest>().Select(t => t.Info.Category + "/" + t.Info.Name));
                // The password is compared exactly, case included, and a wrong one is refused for
                // either kind.
                Assert.Throws<RemotingException>(() => Reach("Tests", "XMark").Plugins);
                Assert.Throws<RemotingException>(() => Reach("Tune", "xmar").Plugins);
            });
        }

        [Fact]
        public void AlphaEncodeWritesEachCharacterAsFourLetters()
        {
            // Each input character yields four letters. The largest character gives pppp, and
            // empty input gives empty output.
            Assert.Equal("aahiaagiaaejaaeh", Service.AlphaEncode("xhIG"));
            Assert.Equal("pppp", Service.AlphaEncode("\uffff"));
            Assert.Equal("", Service.AlphaEncode(""));
        }

        [Fact]
        public void TheShippedPasswordDecryptsToTheDefault()
        {
            string text;
            // The file holds the encrypted password serialized as an XML string.
            using (StreamReader r = new StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Password.xml")))
                text = (string)new XmlSerializer(typeof(string)).Deserialize(r);
            Assert.Equal("xmark", new BlowfishSimple("BLOWFISH_KEY_PLACEHOLDER").Decrypt(text));
            // It decrypts to the password the other tests use, and decrypting with any other key
            // throws.
            Assert.ThrowsAny<Exception>(() => new BlowfishSimple("another key").Decrypt(text));
        }
    }
}

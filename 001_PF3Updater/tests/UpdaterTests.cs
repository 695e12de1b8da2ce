/*
 * End-to-end tests that start the updater under Mono against a local Python HTTP server, answer
 * its dialogs with xdotool, and check its log, output and files. Each test serves version files
 * with Serve, pairs every Run with a Finish, and answers windows in between; Dispose ends leftover
 * processes and deletes the test's folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

// The updater's windows are found by their names, so only one updater runs at a time
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PF3_Updater.Tests
{
    // Runs PF3-Updater.exe as its users do: from a PF3 folder of its own, under Mono, with the
    // update-server stand-in reached through http_proxy. Needs a display (xvfb-run) and xdotool,
    // which finds its windows by their titles or by the text they show, and presses their keys.
    public class UpdaterTests : IDisposable
    {
        /// <summary>
        /// xdotool reads --name as a regular expression, so these anchors keep one title from
        /// matching the longer titles of the other forms.
        /// </summary>
        private const string Form4Title = "^PF3-Updater$";
        private const string Form2Title = "^PF3-Updater: new PF3$";
        private const string Form1Title = "^PF3-Updater: PF3 update$";

        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own folder and server.
        /// </summary>
        private readonly string root = Path.Combine(Path.GetTempPath(), "pf3u-" + Guid.NewGuid().ToString("N"));
        private readonly string pf3;            // PF3 folder, the updater's working folder
        private readonly string updates;        // files the update server serves
        /// <summary>
        /// Holds update_server.py, and goes first on the updater's PATH, so programs the updater
        /// starts are looked up here before the system ones.
        /// </summary>
        private readonly string stubs;
        private readonly string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PF3-Updater.exe");
        private readonly int port;
        /// <summary>
        /// Completes only once every process writing to the stdout pipe has closed it, so Finish
        /// also waits for copies that share it.
        /// </summary>
        private Task<string> output;            // what the updater and the copies it starts print

        public UpdaterTests()
        {
            pf3 = Path.Combine(root, "PF3");
            updates = Path.Combine(root, "server", "pf3_updates");
            Directory.CreateDirectory(pf3);
            Directory.CreateDirectory(updates);
            // The updater runs from this copy, so it can replace itself inside pf3 while exe stays
            // the original that tests compare against.
            File.Copy(exe, Path.Combine(pf3, "PF3-Updater.exe"));

            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "stubs"))) dir = Path.GetDirectoryName(dir);
            stubs = Path.Combine(dir, "stubs");

            // Binding to port 0 lets the OS pick a free loopback port, which is read and then
            // released for the server.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            // The server gets the folder above updates, matching the /pf3_updates/ path the
            // updater requests.
            Process.Start(new ProcessStartInfo("python3",
                string.Format("\"{0}\" \"{1}\" {2}", Path.Combine(stubs, "update_server.py"), Path.GetDirectoryName(updates), port))
            { UseShellExecute = false });
            // Tries up to 100 times, 100 ms apart (about 10 s), until the server accepts a
            // connection; the loop ends quietly either way.
            for (int i = 0; i < 100; i++)
            {
                try { new TcpClient("127.0.0.1", port).Close(); break; }
                catch (SocketException) { Thread.Sleep(100); }
            }
        }

        public void Dispose()
        {
            // pkill -f matches whole command lines, so any process whose arguments contain the
            // root path is ended before its files go.
            Process.Start("pkill", "-f " + root).WaitForExit();     // the server and any updater left
            Directory.Delete(root, true);
        }

        // Puts the version files on the server; a newer updater is served as a changed copy
        private void Serve(string updater, string latest, string beta = null)
        {
            File.WriteAllText(Path.Combine(updates, "pf3_updater.txt"), updater);
            File.WriteAllText(Path.Combine(updates, "pf3_latest.txt"), latest);
            // Without beta, no pf3_beta.txt is written, so one from an earlier Serve in the same
            // test stays.
            if (beta != null) File.WriteAllText(Path.Combine(updates, "pf3_beta.txt"), beta);
            // The extra byte makes the served updater differ from exe, e.g. a 100-byte exe is
            // served as 101 bytes, so byte comparisons show which copy is installed.
            File.WriteAllBytes(Path.Combine(updates, "PF3-Updater.exe"), File.ReadAllBytes(exe).Concat(new byte[] { 1 }).ToArray());
        }

        private void Run(params string[] args)
        {
            // Arguments are joined with spaces and not quoted, so none may contain a space.
            var info = new ProcessStartInfo("mono", "PF3-Updater.exe " + string.Join(" ", args))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                WorkingDirectory = pf3
            };
            // Routes the updater's plain HTTP requests to the local server whatever host the URL
            // names.
            info.EnvironmentVariables["http_proxy"] = "http://127.0.0.1:" + port;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            info.EnvironmentVariables["PATH"] = stubs + ":" + Environment.GetEnvironmentVariable("PATH");
            // Only the latest output is kept, so each Run must be followed by Finish; reading
            // asynchronously keeps a full pipe from stalling the updater.
            output = Process.Start(info).StandardOutput.ReadToEndAsync();
        }

        // Waits until the updater and every copy it started have ended
        private string Finish()
        {
            Assert.True(output.Wait(60000), "the updater did not end");
            return output.Result;
        }

        private static string Xdotool(params string[] args)
        {
            // Each argument is quoted so titles with spaces, such as PF3 available: 1.1.0, stay
            // one argument.
            var p = Process.Start(new ProcessStartInfo("xdotool", string.Join(" ", args.Select(a => "\"" + a + "\"")))
            { UseShellExecute = false, RedirectStandardOutput = true });
            Task<string> printed = p.StandardOutput.ReadToEndAsync();
            if (!p.WaitForExit(30000)) p.Kill();
            // Waiting again after Kill makes ExitCode readable; a killed xdotool exits nonzero and
            // so yields "".
            p.WaitForExit();
            // When several windows match, the first id printed is used.
            return p.ExitCode == 0 ? printed.Result.Split('\n')[0] : "";
        }

        // Finds a shown window by its name, trying for 30 s: xdotool also stops at an X error,
        // as when another window closes while it searches. Returns its id, or "".
        private static string Find(string name)
        {
            string id = "";
            for (int i = 0; i < 150 && id == ""; i++)
            {
                id = Xdotool("search", "--onlyvisible", "--name", name);
                if (id == "") Thread.Sleep(200);
            }
            return id;
        }

        // Waits for a window that shows the text, then presses the key in the form titled so
        private static void Answer(string title, string text, string key)
        {
            // Waiting on the text first means the form has shown its message, not just opened,
            // before the key goes.
            Assert.True(Find(text) != "", "no window shows " + text);
            string form = Find(title);
            Assert.True(form != "", "no window " + title);
            // Return presses a form's accept button, Escape its cancel button, and alt+u or alt+v
            // the button whose text marks that letter with &.
            Xdotool("windowfocus", "--sync", form, "key", key);     // its window may be gone when the key is up
        }

        private string Log()
        {
            return File.ReadAllText(Path.Combine(pf3, "Logs", "PF3-Updater.log"));
        }

        private string Pf3File(string name)
        {
            return Path.Combine(pf3, name);
        }

        [Fact]
        public void U1_StandaloneUpdaterCurrent()
        {
            // The served updater version equals the built one, so only the current message appears
            // and temp-pf3u is not left behind.
            Serve("1.0.0", "1.1.0");
            Run();
            Answer(Form4Title, "PF3-Updater is already current", "Return");
            Finish();
            Assert.False(Directory.Exists(Pf3File("temp-pf3u")));
        }

        [Fact]
        public void U2_StandaloneSelfUpdate()
        {
            Serve("1.0.1", "1.1.0");
            // pf3_updater.txt announces 1.0.1 but no executable is served, so the download fails;
            // the second Serve supplies it.
            File.Delete(Path.Combine(updates, "PF3-Updater.exe"));
            Run();
            Answer(Form4Title, "Unable to download new PF3-Updater", "Return");
            Finish();

            Serve("1.0.1", "1.1.0");
            Run();
            Answer(Form4Title, "New PF3 Updater installed, exiting.", "Return");
            Finish();
            // The replaced updater is kept as PF3-Updater-Old.exe and the served bytes take its
            // place.
            Assert.Equal(File.ReadAllBytes(exe), File.ReadAllBytes(Pf3File("PF3-Updater-Old.exe")));
            Assert.Equal(File.ReadAllBytes(Path.Combine(updates, "PF3-Updater.exe")), File.ReadAllBytes(Pf3File("PF3-Updater.exe")));
        }

        [Fact]
        public void U3_AutomaticCheckPf3Current_KeepsPreviousLog()
        {
            Serve("1.0.0", "1.1.0");
            Run("PF3", "1.1.0");
            Finish();
            string first = Log();
            Assert.Contains("PF3-Updater version check: Current is 1.0.0, latest available for download is 1.0.0", first);
            Assert.Contains("PF3 version check: Running 1.1.0, latest full release is 1.1.0", first);
            Assert.Contains("PF3 is current full release, no update available", first);

            Run("PF3", "1.1.0");
            Finish();
            // A second run moves the whole first log to PF3-Updater-old.log and starts a fresh log
            // with one Starting checks line.
            Assert.Equal(first, File.ReadAllText(Path.Combine(pf3, "Logs", "PF3-Updater-old.log")));
            Assert.Single(Log().Split('\n'), l => l.Contains("Starting checks"));
        }

        [Fact]
        public void U4_ManualCheckPf3Current()
        {
            Serve("1.0.0", "1.1.0");
            // PF3M is a manual check, which shows a window even when PF3 is current.
            Run("PF3M", "1.1.0");
            Answer(Form4Title, "PF3 is current, no update available", "Return");
            Finish();

            // The pattern ends only the server, whose command line holds update_server.py and the
            // root path.
            Process.Start("pkill", "-f update_server.py.*" + root).WaitForExit();     // server unreachable
            Run("PF3M", "1.1.0");
            Answer(Form4Title, "PF3 version check failed", "Return");
            Finish();
        }

        [Fact]
        public void U5_BetaCheck()
        {
            Serve("1.0.0", "1.1.0", "1.2.0");
            // BETA in fourth place makes the check compare against pf3_beta.txt, whose 1.2.0 is
            // newer than 1.1.0.
            Run("PF3", "1.1.0", "x", "BETA");
            Answer(Form4Title, "PF3 Beta release 1.2.0.*is available in the support forum", "Return");
            Finish();
            Assert.Contains("New version of PF3 Beta available: 1.2.0", Log());

            Serve("1.0.0", "1.1.0", "1.1.0");
            Run("PF3", "1.1.0", "x", "BETA");
            Finish();                                   // automatic: logged, no window
            Assert.Contains("PF3 Beta is current, no update available", Log());

            Run("PF3M", "1.1.0", "x", "BETA");
            Answer(Form4Title, "PF3 Beta release 1.1.0.*is the latest available", "Return");
            Finish();
        }

        [Fact]
        public void U6_NewPf3ReleaseNotTaken()
        {
            Serve("1.0.0", "1.1.0");
            Run("PF3", "1.0.0");
            // Escape is Form2's cancel button, so the update is declined while the downloaded
            // updater copy stays in temp-pf3u.
            Answer(Form2Title, "New version of PF3 available: 1.1.0", "Escape");
            Finish();
            Assert.True(File.Exists(Pf3File(Path.Combine("temp-pf3u", "PF3-Updater.exe"))));
            string log = Log();
            Assert.Contains("New full release of PF3 available: 1.1.0", log);
            Assert.Contains("PF3 update not taken", log);
        }

        [Fact]
        public void U7_VersionHistory()
        {
            Serve("1.0.0", "1.1.0");
            File.WriteAllText(Path.Combine(updates, "Version_History.pdf"), "%PDF-1.4 history");
            Run("PF3M", "1.0.0");
            // alt+v picks Version history; the updater downloads the PDF into temp-pf3u, logs it,
            // then shows Form2 again without that button.
            Answer(Form2Title, "&Version history", "alt+v");
            // Waits up to 30 s, in 100 ms steps, for the log line.
            for (int i = 0; i < 300 && !Log().Contains("PF3 version history displayed"); i++) Thread.Sleep(100);
            Assert.NotEqual("", Find("PF3 available: 1.1.0"));
            Assert.Equal("", Xdotool("search", "--onlyvisible", "--name", "&Version history"));
            Answer(Form2Title, "PF3 available: 1.1.0", "Escape");
            Assert.Contains("cmd: start temp-pf3uVersion_History.pdf", Finish());
            Assert.Equal("%PDF-1.4 history", File.ReadAllText(Pf3File(Path.Combine("temp-pf3u", "Version_History.pdf"))));
            Assert.Contains("PF3 version history displayed", Log());
        }

        [Fact]
        public void U8_Pf3Update()
        {
            Serve("1.0.0", "1.1.0");
            // The nested entry forces extraction to create the Data folder, and PF3.txt must
            // overwrite the old copy written below.
            using (ZipArchive zip = ZipFile.Open(Path.Combine(updates, "PF3.zip"), ZipArchiveMode.Create))
            {
                using (var w = new StreamWriter(zip.CreateEntry("PF3.txt").Open())) w.Write("new");
                using (var w = new StreamWriter(zip.CreateEntry("Data/Sounds.txt").Open())) w.Write("sounds");
            }
            File.WriteAllText(Pf3File("PF3.txt"), "old");
            Run("PF3", "1.0.0");
            Answer(Form2Title, "New version of PF3 available: 1.1.0", "alt+u");
            Answer(Form1Title, "PF3 release installed", "Return");
            Finish();
            Assert.Equal("new", File.ReadAllText(Pf3File("PF3.txt")));
            Assert.Equal("sounds", File.ReadAllText(Pf3File(Path.Combine("Data", "Sounds.txt"))));
            Assert.Contains("Exiting PF3 update routine", Log());
        }

        [Fact]
        public void U8_Pf3UpdateDownloadFails()
        {
            Serve("1.0.0", "1.1.0");
            // No PF3.zip is served, so the server answers 404 and that code reaches both the
            // window and the log.
            Run("PF3", "1.0.0");
            Answer(Form2Title, "New version of PF3 available: 1.1.0", "alt+u");
            Answer(Form1Title, "PF3 release download failed: 404", "Return");
            Finish();
            Assert.Contains("PF3 release download failed: 404", Log());
            Assert.DoesNotContain("PF3 release installed", Log());
        }

        [Fact]
        public void U9_SelfUpdateDuringPf3Check()
        {
            // The served updater is newer, so the updater replaces itself first; a manual check
            // then stops and asks for a re-run, an automatic one goes on to the PF3 check.
            Serve("1.0.1", "1.1.0");
            Run("PF3M", "1.1.0");
            Answer(Form4Title, "Please re-run manual check.", "Return");
            Finish();
            Assert.Contains("PF3-Updater updated, PF3 update not needed", Log());
            Assert.True(File.Exists(Pf3File("PF3-Updater-Old.exe")));

            Run("PF3", "1.0.0");
            Answer(Form2Title, "New version of PF3 available: 1.1.0", "Escape");
            Finish();
            Assert.Contains("PF3-Updater updated, continuing with PF3 update", Log());
        }

        [Fact]
        public void OlderArgumentForms()
        {
            Serve("1.0.0", "1.1.0");
            // PF3R with no version gives a Form2 message without a version number.
            Run("PF3R");
            Answer(Form2Title, "^ *New version of PF3 available$", "Escape");
            Finish();
            Assert.Contains("PF3 update not taken", Log());

            // PF3U <pid> <NewPF3> <Manual|Automatic>, from an updater that has ended
            Directory.CreateDirectory(Pf3File("temp-pf3u"));
            File.Copy(Path.Combine(updates, "PF3-Updater.exe"), Pf3File(Path.Combine("temp-pf3u", "PF3-Updater.exe")));
            // The newer updater waits in temp-pf3u; running PF3U copies it over PF3-Updater.exe in
            // the PF3 folder.
            Run("PF3U", "99999999", "False", "Manual");
            Answer(Form4Title, "Please re-run manual check.", "Return");
            Finish();
            Assert.Equal(File.ReadAllBytes(Path.Combine(updates, "PF3-Updater.exe")), File.ReadAllBytes(Pf3File("PF3-Updater.exe")));
        }
    }
}

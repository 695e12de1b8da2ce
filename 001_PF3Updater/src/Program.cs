/*
 * Checks an update server for a newer build of this updater executable and of the PF3 application,
 * and relaunches itself to carry out any update. Main reads the run mode from the command line,
 * fetches plain-text version numbers through WebGet and compares them as System.Version values. An
 * outdated updater downloads its replacement into the temp folder and starts it with PF3U
 * arguments that include its own process id; that copy waits for the caller to exit, swaps the
 * executables, then carries on. When only PF3 is outdated, the updater copies itself to the temp
 * folder and starts the copy with PF3R arguments. Public static fields hold the mode flags and the
 * text set just before each form is run, and LogOpen, LogWrite and LogClose share the static log
 * stream.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace PF3_Updater
{
    static class Program
    {
        /// <summary>
        /// Relative to the working directory; tempExe starts with a backslash, so tempDir + tempExe
        /// gives "temp-pf3u\PF3-Updater.exe".
        /// </summary>
        public const string tempDir = @"temp-pf3u";
        public const string tempExe = @"\PF3-Updater.exe";
        /// <summary>
        /// Milliseconds passed to Task.Wait; Wait returns after this time without cancelling the
        /// request, and the task.Result read that follows still blocks until the request has
        /// finished.
        /// </summary>
        public const int WebCommsTimeout = 1000;                // 1 Second timeout for HttpClient operations

        /// <summary>
        /// Both paths resolve against the working directory; LogOpen renames the current log to the
        /// old name when a fresh session starts.
        /// </summary>
        private const string Log_file = @"Logs/PF3-Updater.log"; // File for current log
        private const string Oldlog_file = @"Logs/PF3-Updater-old.log"; // File for previous log

        /// <summary>
        /// Null whenever logging is closed or was never opened, which LogWrite and LogClose test
        /// for.
        /// </summary>
        public static FileStream logStream;                     // Controls logging output
        public static StreamWriter logWriter;                   // Stream writer class for log file
        /// <summary>
        /// True for the first Form2 display, then set to false before the second one after the
        /// version history has been offered.
        /// </summary>
        public static bool showPDF;                             // Flag for viewing of PDF version history
        public static string messageString;                     // String passed to message form

        public static bool NewPF3;                              // New PF3 version flag
        public static bool ManualCheck;                         // Manual check flag
        public static bool BetaVersion;                         // Beta version flag
        public static bool Standalone;                          // Standalone updater flag
        /// <summary>
        /// Set on re-entry when the fourth command-line element (s[3]) is "Standalone", as appended
        /// by a standalone parent.
        /// </summary>
        public static bool StandaloneR;                         // Standalone re-entry flag
        public static bool PF3Request;                          // PF3 check requested
        /// <summary>
        /// True for both PF3U and PF3R starts; it skips the updater self-check and opens the log in
        /// append mode.
        /// </summary>
        public static bool Reentry;                             // Re-entry after update

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // pf3Ver stays "0.0.0" unless the PF3 check succeeds or re-entry arguments supply it,
            // and it is forwarded on the child's command line.
            string detVer = "0.0.0", remVer = "0.0.0", pf3Ver = "0.0.0";
            string beta = "";

            // Check for run mode
            string[] s = System.Environment.GetCommandLineArgs();
            // Element 0 of GetCommandLineArgs is the program path, so a length of 1 means no
            // arguments were passed.
            if (s.Length == 1) Standalone = true;            // No arguments indicated standalone run

            bool argsok = true;               // Used to determine whether any passed arguments are good
            if (!Standalone)                  // Not in standalone mode, check passed arguments
            {
                // A full PF3U start carries five arguments after the path (for example "PF3U 1.5.0
                // Manual True 4242", length 6) and PF3R at least two; shorter lists clear argsok,
                // and the re-entry code reads the PF3U values in a different order.
                if ((string.Equals(s[1], "PF3U") && s.Length < 6)
                    || (string.Equals(s[1], "PF3R") && s.Length < 3)) argsok = false;

                if (string.Equals(s[1], "PF3U") || string.Equals(s[1], "PF3R"))
                {
                    Reentry = true;
                    StandaloneR = (s.Length > 3 && string.Equals(s[3], "Standalone"));   // Determine re-entry standalone mode
                }

                // A check requested by PF3 passes the detected PF3 version in s[2] and,
                // optionally, "Beta" (any case) in s[4].
                if (string.Equals(s[1], "PF3") || string.Equals(s[1], "PF3M"))
                {
                    PF3Request = true;
                    ManualCheck = (string.Equals(s[1], "PF3M"));

                    if (s.Length > 4)
                    {
                        BetaVersion = (s[4].ToUpper() == "BETA");
                        if (BetaVersion) beta = " Beta";
                    }

                    // Check for temporary directory, delete if it exists
                    string tempdir = Path.GetFullPath(tempDir);
                    // Removes leftovers from an earlier run; a failed delete is ignored and the
                    // folder is reused.
                    if (Directory.Exists(tempdir))
                    {
                        try { Directory.Delete(tempdir, true); }
                        catch (Exception) { }
                    }
                }
            }

            // Open log unless it's a standalone check or re-entry calls
            bool sla = (Standalone || StandaloneR);

            // A first run rotates the log files, while a re-entry appends to the same file as its
            // parent; standalone modes never open a log, so their LogWrite calls do nothing.
            if (!sla) LogOpen(!Reentry);

            if (!sla && !Reentry) LogWrite("Starting checks for updated versions");

            // Create client for web operations
            HttpClient httpClient = new HttpClient();
            // Stays false on re-entry, so a re-entered updater never downloads itself again.
            bool updpf3 = false;

            // Check for updates to PF3-Updater, unless re-entering after an update
            if (!Reentry)
            {
                detVer = System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString();
                detVer = detVer.Substring(0, detVer.Length - 2);
                // Connect to Web service to get version data
                string strUrl = "http://updates.example/pf3_updates/pf3_updater.txt";
                var address = new Uri(strUrl);
                var task = WebGet(httpClient, address);
                task.Wait(WebCommsTimeout);             // wait for the response

                // Check result is OK
                if (task.Result != null && task.Result.IsSuccessStatusCode)
                {
                    // The server body is bare version text; new Version throws a FormatException
                    // if it is not a dotted number.
                    remVer = task.Result.Content.ReadAsStringAsync().Result;
                    if (!Standalone) LogWrite(string.Format("PF3-Updater version check: Current is {0}, latest available for download is {1}", detVer, remVer));
                    Version pf3u1 = new Version(detVer);
                    Version pf3u2 = new Version(remVer);
                    // CompareTo is negative only when the running build is older, e.g. 1.4.2
                    // against 1.5.0 sets updpf3, while 1.5.0 against 1.5.0 does not.
                    updpf3 = (pf3u1.CompareTo(pf3u2) < 0);
                    if (updpf3)
                    {
                        messageString = "New version of PF3-Updater available";
                        // Standalone users see the message without the version number, and it is
                        // not logged because no log is open.
                        if (!Standalone) messageString += string.Format(": {0}", remVer);
                    }
                    else
                    {
                        messageString = "PF3-Updater is already current";
                        if (!Standalone) messageString += ", no update required";
                    }

                    if (!Standalone) LogWrite(messageString);
                }
                else messageString = "PF3-Updater version check failed";

            }

            // A standalone run never has PF3Request set, so with no updater update it only shows
            // the result or failure message and ends.
            if (Standalone && !updpf3)
            {
                Application.Run(new Form4());
                LogClose();
            }
            else
            {
                // Check for updates to PF3 if a regular check requested
                if (PF3Request)
                {
                    NewPF3 = false;
                    // Replaces the updater's own version with the PF3 version, which the beta
                    // check below also compares against.
                    detVer = s[2];        // Use the version that has been detected by PF3
                    string strUrl = "http://updates.example/pf3_updates/pf3_latest.txt";
                    var address = new Uri(strUrl);
                    var task = WebGet(httpClient, address);
                    task.Wait(WebCommsTimeout);             // wait for the response

                    // Check result is OK
                    if (task.Result != null && task.Result.IsSuccessStatusCode)
                    {
                        remVer = task.Result.Content.ReadAsStringAsync().Result;
                        LogWrite(string.Format("PF3 version check: Running {0}{1}, latest full release is {2}", detVer, beta, remVer));
                        Version pf31 = new Version(detVer);
                        Version pf32 = new Version(remVer);
                        NewPF3 = (pf31.CompareTo(pf32) < 0);
                        if (!NewPF3) LogWrite("PF3 is current full release, no update available");
                        else
                        {
                            LogWrite(string.Format("New full release of PF3 available: {0}", remVer));
                        }
                        // Kept whether or not the release is newer, so it can be passed on to the
                        // child process.
                        pf3Ver = remVer;
                    }
                    else if (!updpf3)
                    {
                        // Reached only when the updater is not being replaced as well; otherwise
                        // the run continues to download the new updater without a PF3 version.
                        messageString = "PF3 version check failed";
                        LogWrite(messageString);
                        if (ManualCheck) Application.Run(new Form4());
                        LogClose();
                        return;
                    }
                }

                // Update required?
                if (NewPF3 || updpf3)
                {
                    // Create temporary directory
                    string tempdir = Path.GetFullPath(tempDir);
                    // Created only when missing; failure to create it ends the run with a message,
                    // as nothing can be downloaded or copied there.
                    if (!Directory.Exists(tempdir))
                    {
                        try { Directory.CreateDirectory(tempdir); }
                        catch (Exception)
                        {
                            messageString = "PF3-Updater: Unable to create temporary directory";
                            Application.Run(new Form4());
                            LogClose();
                            return;
                        }
                    }
                }

                if (NewPF3 || updpf3)
                {
                    // The running executable in the working directory and its copy or replacement
                    // in the temp folder.
                    string oldexe = Path.GetFullPath("PF3-Updater.exe");
                    string newexe = Path.GetFullPath(tempDir + tempExe);
                    string strUrl;
                    if (updpf3)
                    {
                        if (!Standalone) LogWrite("Downloading new PF3-Updater");
                        strUrl = "http://updates.example/pf3_updates/PF3-Updater.exe";
                        var address = new Uri(strUrl);
                        var task = WebGet(httpClient, address);
                        task.Wait(WebCommsTimeout);             // wait for the response

                        // Check result is OK
                        if (task.Result != null && task.Result.IsSuccessStatusCode)
                        {
                            // The whole response body is written to the temp executable path,
                            // overwriting any earlier file.
                            var resultStream = task.Result.Content.ReadAsStreamAsync().Result;
                            var fileStream = File.Create(newexe);
                            resultStream.Seek(0, SeekOrigin.Begin);       // don't know why this is required but it is
                            resultStream.CopyTo(fileStream);
                            fileStream.Close();
                            if (!Standalone) LogWrite("New version of PF3-Updater downloaded");
                        }
                        else
                        {
                            messageString = "PF3-Updater: Unable to download new PF3-Updater";
                            LogWrite(messageString);
                            Application.Run(new Form4());
                            LogClose();
                            return;
                        }
                        // strUrl is reused here as the first token of the child's argument list.
                        strUrl = "PF3U ";
                    }
                    else
                    {
                        // Copy PF3 updater to re-enter with new PF3
                        // This is being done as process performance was poor with CheckForUpdates
                        File.Copy(oldexe, newexe, true);
                        // The child runs from the temp folder rather than from the executable the
                        // current process was started from.
                        strUrl = "PF3R ";
                    }

                    // When updating PF3, indicate back to PF3-Updater that update was required
                    // For standalone, indicate this also
                    Process currentproc = Process.GetCurrentProcess();
                    // Examples: updater update on a manual check gives "PF3U 1.5.0 Manual True
                    // 4242", matching the PF3U parse of s[2] to s[5]; a PF3-only update gives
                    // "PF3R 1.5.0 Automatic "; a standalone updater update gives "PF3U 0.0.0
                    // Standalone False 4242", which sets StandaloneR in the child.
                    string argstr = strUrl;
                    argstr += pf3Ver;
                    if (Standalone) argstr += " Standalone ";
                    else if (ManualCheck) argstr += " Manual ";
                    else argstr += " Automatic ";
                    if (updpf3) argstr = argstr + NewPF3.ToString() + " " + currentproc.Id.ToString();
                    // The working directory is the folder of the current executable, so the child
                    // resolves the log, temp folder and executable names to the same files.
                    ProcessStartInfo startInfo = new ProcessStartInfo()
                    {
                        FileName = newexe,
                        Arguments = argstr,
                        UseShellExecute = false,
                        WindowStyle = ProcessWindowStyle.Minimized,
                        WorkingDirectory = Path.GetDirectoryName(oldexe)
                    };
                    // This process closes its log and returns from Main straight away; a PF3U
                    // child waits for its process id before touching the executable.
                    Process.Start(startInfo);
                    LogClose();
                }
                else
                {
                    // Check for PF3 Beta version if required
                    if (BetaVersion)
                    {
                        // Only reached when neither PF3 nor the updater needs an update; a failed
                        // beta request falls through to the normal path below.
                        string strUrl = "http://updates.example/pf3_updates/pf3_beta.txt";
                        var address = new Uri(strUrl);
                        var task = WebGet(httpClient, address);
                        task.Wait(WebCommsTimeout);             // wait for the response

                        // Check result is OK
                        if (task.Result != null && task.Result.IsSuccessStatusCode)
                        {
                            remVer = task.Result.Content.ReadAsStringAsync().Result;
                            LogWrite(string.Format("PF3 Beta version check requested: Current is {0}, latest available is {1}", detVer, remVer));
                            Version betaver1 = new Version(detVer);
                            Version betaver2 = new Version(remVer);
                            if (betaver1.CompareTo(betaver2) < 0)
                            {
                                LogWrite(string.Format("New version of PF3 Beta available: {0}", remVer));
                                messageString = string.Format("          PF3 Beta release {0}\n   is available in the support forum", remVer);
                                Application.Run(new Form4());
                            }
                            else
                            {
                                LogWrite("PF3 Beta is current, no update available");
                                messageString = string.Format("          PF3 Beta release {0}\n             is the latest available", remVer);
                                // An up-to-date beta is reported only on a manual check, while a
                                // newer beta is always shown.
                                if (ManualCheck) Application.Run(new Form4());
                            }

                            LogWrite("PF3-Updater exiting");
                            LogClose();
                            return;
                        }
                    }

                    // Entering again after update to PF3-Updater
                    if (Reentry && string.Equals(s[1], "PF3U"))
                    {
                        int mainpid;
                        if (argsok)
                        {
                            pf3Ver = s[2];
                            ManualCheck = string.Equals(s[3], "Manual");
                            NewPF3 = string.Equals(s[4], "True");
                            // int.Parse throws if the process id argument is not a number.
                            mainpid = int.Parse(s[5]);
                        }
                        else
                        {
                            ManualCheck = string.Equals(s[4], "Manual");
                            NewPF3 = string.Equals(s[3], "True");
                            mainpid = int.Parse(s[2]);
                        }
                        // Waiting lets the parent release its executable before it is renamed;
                        // GetProcessById throws ArgumentException when no process has that id.
                        try { Process.GetProcessById(mainpid).WaitForExit(); }
                        catch (ArgumentException) { }       // Calling updater has already ended

                        // Handle updating of PF3-Updater, swap in new exe
                        string exe1 = Path.GetFullPath("PF3-Updater.exe");
                        string exe1old = Path.GetFullPath("PF3-Updater-Old.exe");
                        string exe2 = Path.GetFullPath(tempDir + tempExe);
                        // The previous backup is deleted, the current executable is renamed to the
                        // backup name and the downloaded copy takes its place; File.Delete does
                        // not throw when the backup does not exist.
                        File.Delete(exe1old);
                        File.Move(exe1, exe1old);
                        File.Copy(exe2, exe1, true);

                        // Inform user PF3-Updater is updated and ready for a rerun if needed
                        if (!NewPF3)
                        {
                            // Standalone re-entries never opened a log, so only the other modes
                            // log and close here.
                            if (!sla)
                            {
                                messageString = "PF3-Updater updated, PF3 update not needed";
                                LogWrite(messageString);
                                LogWrite("PF3-Updater exiting");
                                LogClose();
                            }

                            if (ManualCheck)
                            {
                                messageString = "New PF3 Updater installed, exiting.\n" +
                                    "       Please re-run manual check.";
                                Application.Run(new Form4());
                            }
                            else if (StandaloneR)
                            {
                                messageString = "New PF3 Updater installed, exiting.";
                                Application.Run(new Form4());
                            }
                            // With no PF3 update pending, the re-entered updater ends here
                            // whatever message it showed.
                            return;
                        }
                        else LogWrite("PF3-Updater updated, continuing with PF3 update");
                    }

                    // Entering again after update to PF3
                    if (Reentry && string.Equals(s[1], "PF3R"))
                    {
                        // A PF3R start always means a newer PF3 release was found, and the short
                        // argument form falls back to an automatic check.
                        NewPF3 = true;
                        if (argsok)
                        {
                            pf3Ver = s[2];
                            ManualCheck = string.Equals(s[3], "Manual");
                        }
                        else ManualCheck = false;
                    }

                    // Regular run, continue with PF3 updating
                    // Engage visual styles
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);

                    // Test for PF3 update
                    if (!NewPF3)
                    {
                        // The current-version message is shown only when a user asked for the
                        // check.
                        if (ManualCheck)
                        {
                            messageString = "PF3 is current, no update available";
                            Application.Run(new Form4());
                        }
                        LogWrite("PF3-Updater exiting");
                        LogClose();
                        return;
                    }

                    // New PF3, continue with update
                    LogWrite("Entering PF3 update routine");

                    string url;
                    string fullname;
                    string tmpdir = Path.GetFullPath(tempDir);

                    // Message to user
                    showPDF = true;
                    // The short argument form leaves pf3Ver unknown, so the message omits the
                    // number.
                    if (argsok) messageString = string.Format("New version of PF3 available: {0}", pf3Ver);
                    else messageString = "         New version of PF3 available";
                    Form2 msgForm = new Form2();              // Start message form
                    // Form2's result decides the path: Retry asks for the version history, and OK
                    // goes on to the update form.
                    DialogResult userResponse = msgForm.ShowDialog();
                    if (userResponse == DialogResult.Retry)      // User requested PDF of version history
                    {
                        LogWrite("PF3 version history requested");
                        // Show PDF of version history
                        // Create temp directory to receive the download file
                        try { Directory.CreateDirectory(tmpdir); }
                        catch (Exception e1)
                        {
                            MessageBox.Show(e1.Message);
                            Application.Exit();
                            LogClose();
                            return;
                        }
                        url = "http://updates.example/pf3_updates/Version_History.pdf";
                        fullname = Path.GetFullPath(tempDir + @"\Version_History.pdf");
                        var address1 = new Uri(url);
                        var task1 = WebGet(httpClient, address1);
                        task1.Wait(WebCommsTimeout);             // wait for the response
                        if (task1.Result != null && task1.Result.IsSuccessStatusCode)
                        {
                            try
                            {
                                using (FileStream fs = new FileStream(fullname, FileMode.Create))
                                {
                                    // The download is waited on synchronously so the file is
                                    // complete before the viewer starts.
                                    Task t1 = task1.Result.Content.CopyToAsync(fs);
                                    t1.Wait();
                                    fs.Close();
                                }

                                // Start command with command in current folder
                                string str = "/C start " + tempDir + @"\Version_History.pdf";
                                // "cmd /C start" opens the PDF with the file association of the
                                // system, using the path relative to the working directory; any
                                // error here is ignored and the second dialog still appears.
                                Process.Start("cmd", str);
                                LogWrite("PF3 version history displayed");
                            }
                            catch (Exception) { }
                        }
                        // The second dialog's result replaces the first, so only its OK starts
                        // Form1.
                        showPDF = false;
                        Form2 msgForm2 = new Form2();           // Re-call message form with appropriate buttons
                        userResponse = msgForm2.ShowDialog();
                    }

                    // Start main update form with relevant options
                    if (userResponse == DialogResult.OK) Application.Run(new Form1());
                    else
                    {   // No update, tidy up
                        // Any result other than OK from the last dialog ends the run without
                        // updating.
                        LogWrite("PF3 update not taken");
                        LogWrite("Exiting PF3 update routine");
                    }
                    // Closes the log once Form1's message loop has ended, or straight away when no
                    // update was taken.
                    LogClose();
                }
            }
        }

        /// <summary>
        /// Start a request to the update server; a request that fails gives a null response
        /// </summary>
        public static Task<HttpResponseMessage> WebGet(HttpClient httpClient, Uri address)
        {
            // A faulted or canceled request, such as a network error or HttpClient's own timeout,
            // completes as null instead of throwing, which is why every caller tests the result
            // for null before reading the status.
            return httpClient.GetAsync(address).ContinueWith(t => t.Status == TaskStatus.RanToCompletion ? t.Result : null);
        }

        /// <summary>
        /// Set up logging for this session
        /// </summary>
        private static void LogOpen(bool newfile)
        {
            // Logs sits in the working directory, which a child process inherits from its parent.
            string logdir;
            logdir = Path.GetFullPath(@"Logs");
            if (!Directory.Exists(logdir))
            {
                try { Directory.CreateDirectory(logdir); }
                catch (Exception e)
                {
                    MessageBox.Show(e.Message);
                    Application.Exit();
                    Environment.Exit(1);            // Main goes on otherwise, as no message loop runs
                }
            }

            // Change log files when required
            if (newfile)
            {
                // Only one previous session is kept: an existing old log is deleted before the
                // current one takes its name.
                if (File.Exists(Log_file))
                {
                    if (File.Exists(Oldlog_file)) File.Delete(Oldlog_file);
                    File.Move(Log_file, Oldlog_file);
                }
            }
            // Appending lets a re-entered child add to its parent's log, FileShare.Read lets the
            // file be read while open, and AutoFlush writes each line immediately.
            logStream = File.Open(Log_file, FileMode.Append, FileAccess.Write, FileShare.Read);
            logWriter = new StreamWriter(logStream) { AutoFlush = true };
        }

        public static void LogWrite(string message)
        {
            // Check if logging active
            DateTime date = DateTime.Now;
            // The timestamp uses the current culture's date format; with no open log the message
            // is dropped.
            if (logWriter != null) logWriter.WriteLine(date.ToString() + " " + message);
        }

        public static void LogClose()
        {
            // Close log if open
            if (logWriter != null)
            {
                // Clearing both fields makes LogClose safe to call again and turns later LogWrite
                // calls into no-ops.
                logWriter.Flush();
                logWriter.Close();
                logWriter = null;
            }

            if (logStream != null)
            {
                logStream.Close();
                logStream = null;
            }
        }
    }
}

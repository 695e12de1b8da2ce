/*
 * Shown as the PF3 update window: once visible, it downloads PF3.zip into the temporary directory
 * and extracts it over the folder holding that directory, showing and logging each step. All the
 * work runs on the UI thread inside the Shown handler, so the last step stays on screen until
 * Close is clicked or Return pressed.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net.Http;
using System.Windows.Forms;

namespace PF3_Updater
{
    public partial class Form1 : Form
    {
        public Form1()
        {
            InitializeComponent();
        }

        private void Form1_Shown(object sender, EventArgs e)
        {
            string tmpdir = Path.GetFullPath(Program.tempDir);
            // For a tempDir resolving to /x/PF3/temp-pf3u, the release is unpacked under /x/PF3.
            string destdir = Path.GetDirectoryName(tmpdir);     // PF3 folder, which holds the temporary directory
            string zipname = Path.Combine(tmpdir, "PF3.zip");

            ShowStep("Downloading PF3 release");
            Directory.CreateDirectory(tmpdir);
            HttpClient httpClient = new HttpClient();
            var task = Program.WebGet(httpClient, new Uri("http://updates.example/pf3_updates/PF3.zip"));
            task.Wait(Program.WebCommsTimeout);             // wait for the response

            // Check result is OK
            if (task.Result != null && task.Result.IsSuccessStatusCode)
            {
                // The stream is closed before ZipFile.OpenRead opens the same file to read it.
                using (FileStream fs = File.Create(zipname)) task.Result.Content.CopyToAsync(fs).Wait();
                ShowStep("Installing PF3 release");

                // Extract every entry, overwriting the files already there
                using (ZipArchive zip = ZipFile.OpenRead(zipname))
                {
                    foreach (ZipArchiveEntry entry in zip.Entries)
                    {
                        string fullname = Path.Combine(destdir, entry.FullName);
                        Directory.CreateDirectory(Path.GetDirectoryName(fullname));
                        // Entries with an empty Name are folder entries, so only their folder is
                        // created; Data/Sounds.txt lands at destdir/Data/Sounds.txt.
                        if (entry.Name.Length > 0) entry.ExtractToFile(fullname, true);
                    }
                }
                ShowStep("PF3 release installed");
            }
            else ShowStep("PF3 release download failed" + (task.Result == null ? "" : ": " + (int)task.Result.StatusCode));
            Program.LogWrite("Exiting PF3 update routine");
        }

        // Show a step of the update and log it
        private void ShowStep(string message)
        {
            label1.Text = message;
            // This repaints at once, because the handler holds the UI thread and no paint message
            // is handled until it returns.
            label1.Refresh();
            Program.LogWrite(message);
        }

        private void button1_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}

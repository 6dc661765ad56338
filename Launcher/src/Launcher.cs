/*
 * Starts the tool named by AppInfo if no process with its name is running, then, when a network is
 * available, passes the AppInfo settings to an Updater to check for updates of the updater and of
 * the tool. The constructor runs the steps in a fixed order: delete leftover *.old files, copy
 * settings from AppInfo into fields, then launch and update. The fields must be filled before
 * check_network, because both LaunchProgram and the Updater read them. When the update window
 * reports status() true, the tool this launcher started is ended and the launcher restarts; every
 * path then ends the process with Environment.Exit(0).
 */
using System;
using System.Linq;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using updatelibrary;
using appinfo;

namespace Launcher
{
    public partial class Launcher : Form
    {
        //app_info
        Process p = new Process();
        /// <summary>
        /// GetCurrentAppInfo copies from this field by field, so the literal defaults below remain
        /// only for fields not yet reached when a read throws.
        /// </summary>
        AppInfo app_info = new AppInfo();
        Version AppVersion = new Version(0, 0, 0, 0);
        Version PackageVersion = new Version(0, 0, 0, 0);
        string App_executable = "Temp.exe";
        string ProcessName = "Temp";
        string UpdateInfoPath = "";
        string UpdateHistoryPDFName = "";
        string RegistryNewInst = "";
        string secure_key = "";
        string Freischaltpfad = "";
        string Configpfad = "";

        public Launcher()
        {
            InitializeComponent();
            CleanUp();
            GetCurrentAppInfo();
            // check_network ends the process with Environment.Exit(0) on every path, so the
            // constructor never returns normally.
            check_network();

        }
        /// <summary>
        /// The first failure, such as a locked .old file, is swallowed, which skips the remaining
        /// files while startup goes on.
        /// </summary>
        private void CleanUp()
        {
            try
            {
                Close();
                DirectoryInfo d = new DirectoryInfo(Application.StartupPath);
                foreach (FileInfo file in d.GetFiles("*.old", SearchOption.TopDirectoryOnly))
                {
                    File.Delete(file.FullName);
                }
            }
            catch (Exception)
            { }
        }
        /// <summary>
        /// A failure is shown in a message box, and startup continues with whatever fields were
        /// already copied.
        /// </summary>
        private void GetCurrentAppInfo()
        {
            try
            {
                AppVersion = app_info.AppVersion;
                PackageVersion = app_info.PackageVersion;
                App_executable = app_info.App_executable;
                ProcessName = app_info.ProcessName;
                UpdateHistoryPDFName = app_info.UpdateHistoryPDFName;
                UpdateInfoPath = app_info.UpdateInfoPath;
                RegistryNewInst = app_info.RegistryNewInst;
                secure_key = app_info.secure_key;
                Freischaltpfad = app_info.Freischaltpfad;
                Configpfad = app_info.Configpfad;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }

        }
        /// <summary>
        /// Updater Register etc
        /// </summary>
        private void check_network()
        {
            try
            {
                // The tool starts before the update check, so it runs even with no network or when
                // the update check fails.
                LaunchProgram();
                if (NetworkInterface.GetIsNetworkAvailable() == true)
                {
                    Updater u = new Updater();

                    u.AppVersion = AppVersion;
                    u.PackageVersion = PackageVersion;
                    u.App_executable = App_executable;
                    u.ProcessName = ProcessName;
                    u.UpdateInfoPath = UpdateInfoPath;
                    u.UpdateHistoryPDFName = UpdateHistoryPDFName;
                    u.secure_key = secure_key;
                    u.Freischaltpfad = Freischaltpfad;
                    u.Configpfad = Configpfad;


                    u.CheckUpdatesforUpdater();
                    u.CheckForUpdates();
                    // When true, the tool is ended so that the restarted launcher finds it gone
                    // and starts it again through LaunchProgram.
                    if (updatelibrary.UI.frmUpdater.status())
                    {
                        // Kill only starts ending the tool; waiting keeps the restarted launcher from finding
                        // it still running. When the tool was already running, p was never started (or it
                        // has exited since), and the launcher restarts all the same.
                        try
                        {
                            p.Kill();
                            p.WaitForExit();
                        }
                        catch (InvalidOperationException)
                        { }
                        System.Windows.Forms.Application.Restart();
                    }
                }
                // Reached whether or not an update ran; the launcher makes a single pass and
                // exits.
                Environment.Exit(0);
            }
            catch (Exception)
            {
                Environment.Exit(0);
            }
        }
        public void LaunchProgram()
        {
            try
            {
                // Matching is exact on the process name, so any process named, for example,
                // "Temp", counts as the tool already running, whoever started it.
                var processe = from pr in Process.GetProcesses() where pr.ProcessName == ProcessName select pr;
                int nrofprocesse = 0;
                foreach (Process pro in processe)
                { nrofprocesse += 1; }
                if (nrofprocesse == 0)
                {
                    // p is kept in a field so check_network can end it later; when the tool was
                    // already running, p stays unstarted.
                    p.StartInfo.FileName = App_executable;
                    p.Start();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }
        private void btn_start_Click(object sender, EventArgs e)
        {
            // The button reuses the same running check, so a click while the tool runs starts no
            // second copy.
            LaunchProgram();
        }

        private void Launcher_Load(object sender, EventArgs e)
        {

        }
    }
}

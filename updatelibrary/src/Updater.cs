/*
 * Compares versions published on an FTP server with the running ones and opens frmUpdater as a
 * modal dialog when the server names something newer. CheckUpdatesforUpdater reads UpdaterInfo.dat
 * from the folder of UpdateInfoPath and compares it with this assembly's own versions;
 * CheckForUpdates reads UpdateInfoPath itself and compares it with AppVersion and PackageVersion.
 * Both need UpdateInfoPath set first. ShowUpdater passes the caller's settings and the server
 * folder on to the form.
 */
using System;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization.Formatters.Binary;
using updatelibrary.Data;
using updatelibrary.UI;

namespace updatelibrary
{
    /// <summary>
    /// Reads the update info from the update server and opens frmUpdater when it names a newer version.
    /// </summary>
    public class Updater
    {
        public Version AppVersion { get; set; }

        public Version PackageVersion { get; set; }

        public string App_executable { get; set; }

        public string ProcessName { get; set; }

        public string UpdateInfoPath { get; set; }

        public string UpdateHistoryPDFName { get; set; }

        public string secure_key { get; set; }

        public string Freischaltpfad { get; set; }

        public string Configpfad { get; set; }

        Version UpdaterVersion = Assembly.GetExecutingAssembly().GetName().Version;

        /// <summary>
        /// Runs at construction; Version.Parse throws if the file version is not a parseable
        /// version string.
        /// </summary>
        Version UpdaterPackageVersion = Version.Parse(Assembly.GetExecutingAssembly().GetCustomAttribute<AssemblyFileVersionAttribute>().Version);

        public void CheckUpdatesforUpdater()
        {
            string path = ServerFolder() + "UpdaterInfo.dat";
            UpdateSaveFile file = ReadInfoFile(path);
            if (IsNewer(file, UpdaterVersion, UpdaterPackageVersion))
            {
                ShowUpdater(file, true);
            }
        }

        public void CheckForUpdates()
        {
            UpdateSaveFile file = ReadInfoFile(UpdateInfoPath);
            if (IsNewer(file, AppVersion, PackageVersion))
            {
                ShowUpdater(file, false);
            }
        }

        private string ServerFolder()
        {
            return UpdateInfoPath.Substring(0, UpdateInfoPath.LastIndexOf('/') + 1);
        }

        private static bool IsNewer(UpdateSaveFile file, Version version, Version packageVersion)
        {
            return file != null && (Version.Parse(file.VersionString) > version || Version.Parse(file.PackageVersionString) > packageVersion);
        }

        /// <summary>
        /// Null when the server holds no such file.
        /// </summary>
        private static UpdateSaveFile ReadInfoFile(string uriString)
        {
            FtpWebRequest request = (FtpWebRequest)WebRequest.Create(uriString);
            request.Credentials = new NetworkCredential("<ftp-user>", "<ftp-password>");
            request.Method = WebRequestMethods.Ftp.DownloadFile;
            try
            {
                using (FtpWebResponse response = (FtpWebResponse)request.GetResponse())
                {
                    return (UpdateSaveFile)new BinaryFormatter().Deserialize(response.GetResponseStream());
                }
            }
            catch (WebException)
            {
                // Every WebException, such as a refused login or a lost connection, also ends
                // here, so the caller treats it as no update; deserialization errors are not
                // caught.
                return null;
            }
        }

        private void ShowUpdater(UpdateSaveFile file, bool forUpdater)
        {
            using (frmUpdater updater = new frmUpdater(file, ServerFolder())
            {
                ProcessName = ProcessName,
                UpdateHistoryPDFName = UpdateHistoryPDFName,
                secure_key = secure_key,
                Freischaltpfad = Freischaltpfad,
                Configpfad = Configpfad,
                UpdateforUpdater = forUpdater,
                UpdaterVersion = UpdaterVersion,
                UpdaterPackageVersion = UpdaterPackageVersion,
                VersionSoftware = AppVersion,
                PackageVersionSoftware = PackageVersion,
            })
            {
                // Blocks until the form closes, so the check after it sees the finished update.
                updater.ShowDialog();
            }
        }
    }
}

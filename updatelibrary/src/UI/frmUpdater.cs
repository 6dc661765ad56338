/*
 * Downloads, deletes and launches the files listed in an UpdateSaveFile, showing each one as a row
 * in a list view and tracking progress on two bars, then reports the result and offers an
 * application restart. The constructor stores the file and sizes the install bar. Load resolves
 * each entry's destination path, fills the rows, checks over FTP that every file to be downloaded
 * exists, and starts the chain with checkAction. The shared index field names the current row: the
 * delete methods and the download-completed handler advance it and call checkAction again, or call
 * finishWork after the last row. Downloads run asynchronously, so each one returns to the message
 * loop and the completed handler picks up the chain. The public properties are read in Load and
 * finishWork, so callers set them before showing the form.
 */
using System;
using System.Linq;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using updatelibrary.Data;

namespace updatelibrary.UI
{
    public partial class frmUpdater : Form
    {
        /// <summary>
        /// Zero-based position of the row being processed in lvItems. deleteFile, deleteDirectory
        /// and the download-completed handler each increment it once per finished row, and
        /// checkAction, the progress handler and the completed handler read the row it points at.
        /// </summary>
        int index;
        /// <summary>
        /// Update description passed to the constructor; its UpdateFileCollection supplies the
        /// rows, and finishWork parses its version strings.
        /// </summary>
        UpdateSaveFile localInfoFile;
        /// <summary>
        /// Set in the constructor, then overwritten with each row's Link column in Load and
        /// DownloadFile before it is used to build a download address.
        /// </summary>
        string baseUrl;
        /// <summary>
        /// Row most recently built in Load.
        /// </summary>
        ListViewItem lvItem;
        /// <summary>
        /// Static so the restart choice outlives the form and can be read through status() after it
        /// closes; only finishWork sets it, to true, when the user answers Yes.
        /// </summary>
        static bool AppRestart;
        /// <summary>
        /// Size in bytes from the FTP SIZE reply for the file being downloaded; the progress
        /// handler divides the received bytes by it.
        /// </summary>
        long length;

        /// <summary>
        /// Row whose Status column was last written by the delete methods or the progress handler;
        /// DownloadFile and Load declare locals of the same name that hide it.
        /// </summary>
        ListViewItem currItem;

        /// <summary>
        /// Passed to sendInfoMail in both the missing-file report and the completion report.
        /// </summary>
        public string ProcessName { get; set; }

        /// <summary>
        /// File name of an entry that Load leaves out of the list when Freischaltlevel is one of
        /// three values.
        /// </summary>
        public string UpdateHistoryPDFName { get; set; }

        /// <summary>
        /// secure_key and the two path properties below are copied into the
        /// Installationsrueckmeldung objects that Load and finishWork create.
        /// </summary>
        public string secure_key { get; set; }

        public string Freischaltpfad { get; set; }

        public string Configpfad { get; set; }

        /// <summary>
        /// When true, finishWork starts Launcher.exe and ends the process instead of asking about a
        /// restart and sending the completion report.
        /// </summary>
        public bool UpdateforUpdater { get; set; }

        /// <summary>
        /// These four versions go to sendInfoMail; in finishWork the software pair is taken from
        /// the update file instead.
        /// </summary>
        public Version UpdaterVersion { get; set; }

        public Version UpdaterPackageVersion { get; set; }

        public Version VersionSoftware { get; set; }

        public Version PackageVersionSoftware { get; set; }

        /// <summary>
        /// Load sets this before building the rows, either from Installationsrueckmeldung or to a
        /// fixed text when Freischaltpfad is empty.
        /// </summary>
        private string Freischaltlevel = "";

        public frmUpdater(UpdateSaveFile _file, string _baseUrl)
        {
            InitializeComponent();

            // Places the form flush with the bottom-right corner of the primary screen's working
            // area; StartPosition is Manual in the designer, so this location is kept.
            this.Location = new Point(Screen.PrimaryScreen.WorkingArea.Right - Width, Screen.PrimaryScreen.WorkingArea.Bottom - Height);
            this.localInfoFile = _file;
            // Each finished row adds 100 to this bar, so with 3 entries the maximum is 300 and the
            // bar is full after the third one.
            this.pbInstall.Maximum = _file.UpdateFileCollection.Count * 100;
            this.baseUrl = _baseUrl;
            }


            /// <summary>
            /// Maps a bracketed token such as "[ProgramFiles]" to the matching folder for this
            /// machine and user, mostly through Environment.GetFolderPath. A token not listed,
            /// including null, yields an empty string, and Path.Combine in Load then leaves the
            /// destination relative to the current directory.
            /// </summary>
            private string getSpecialFolder(string _SpecialFolder)
            {
                string strReplacedSpecialFolder = "";

                switch (_SpecialFolder)
                {
                    case "[InstallDir]":
                        // Resolves to the process's current working directory, which need not be
                        // the folder of the executable.
                        strReplacedSpecialFolder = System.Environment.CurrentDirectory;
                        break;
                    case "[AdminTools]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.AdminTools);
                        break;
                    case "[ApplicationData]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData);
                        break;
                    case "[CDBurning]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CDBurning);
                        break;
                    case "[CommonAdminTools]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonAdminTools);
                        break;
                    case "[CommonApplicationData]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData);
                        break;
                    case "[CommonDesktopDirectory]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDesktopDirectory);
                        break;
                    case "[CommonDocuments]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonDocuments);
                        break;
                    case "[CommonMusic]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonMusic);
                        break;
                    case "[CommonOemLinks]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonOemLinks);
                        break;
                    case "[CommonPictures]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonPictures);
                        break;
                    case "[CommonProgramFiles]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles);
                        break;
                    case "[CommonProgramFilesX86]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFilesX86);
                        break;
                    case "[CommonPrograms]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonPrograms);
                        break;
                    case "[CommonStartMenu]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartMenu);
                        break;
                    case "[CommonStartup]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonStartup);
                        break;
                    case "[CommonTemplates]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonTemplates);
                        break;
                    case "[CommonVideos]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonVideos);
                        break;
                    case "[Cookies]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Cookies);
                        break;
                    case "[Desktop]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop);
                        break;
                    case "[DesktopDirectory]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory);
                        break;
                    case "[Favorites]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Favorites);
                        break;
                    case "[Fonts]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Fonts);
                        break;
                    case "[History]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.History);
                        break;
                    case "[InternetCache]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.InternetCache);
                        break;
                    case "[LocalApplicationData]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData);
                        break;
                    case "[LocalizedResources]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalizedResources);
                        break;
                    case "[MyComputer]":
                        // Root of the drive holding the system folder; for example, "C:\" when the
                        // system folder is "C:\Windows\system32".
                        strReplacedSpecialFolder = System.IO.Directory.GetDirectoryRoot(System.Environment.GetFolderPath(System.Environment.SpecialFolder.System));
                        break;
                    case "[MyDocuments]":
                        // Resolves to the same folder as "[Personal]" below; both read
                        // SpecialFolder.Personal.
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                        break;
                    case "[MyMusic]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyMusic);
                        break;
                    case "[MyPictures]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyPictures);
                        break;
                    case "[MyVideos]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyVideos);
                        break;
                    case "[NetworkShortcuts]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.NetworkShortcuts);
                        break;
                    case "[Personal]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
                        break;
                    case "[PrinterShortcuts]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.PrinterShortcuts);
                        break;
                    case "[ProgramFiles]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles);
                        break;
                    case "[ProgramFilesX86]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86);
                        break;
                    case "[Programs]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs);
                        break;
                    case "[Recent]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Recent);
                        break;
                    case "[Resources]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Resources);
                        break;
                    case "[SendTo]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SendTo);
                        break;
                    case "[StartMenu]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu);
                        break;
                    case "[Startup]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Startup);
                        break;
                    case "[System]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.System);
                        break;
                    case "[SystemX86]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SystemX86);
                        break;
                    case "[Templates]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Templates);
                        break;
                    case "[UserProfile]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile);
                        break;
                    case "[Windows]":
                        strReplacedSpecialFolder = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Windows);
                        break;

                    default:
                        break;
                }
                return strReplacedSpecialFolder;
            }

            /// <summary>
            /// Dispatches the current row by its Action column. Delete actions finish synchronously
            /// and call back into this method for the next row, so consecutive deletes nest on the
            /// same stack. The three download actions return at once, and the completed handler
            /// continues the chain.
            /// </summary>
            private void checkAction()
            {
                // With no entries in the update file there is no row to read, so the run goes
                // straight to finishWork.
                if (this.localInfoFile.UpdateFileCollection.Count == 0)
                {
                 finishWork();
                 return;
                }
                // Column 3 holds the action text copied from the entry in Load; column 2 holds the
                // full destination path and column 4 the Link.
                string action = lvItems.Items[index].SubItems[3].Text;
                switch (action)
                {
                    case "delete file":
                        deleteFile();
                        break;

                    case "copy":
                        DownloadFile();
                        break;

                    case "delete directory":
                        deleteDirectory();
                        break;

                    case "setup":
                        DownloadFile();
                        break;

                    case "start":
                        DownloadFile();
                        break;

                    // Any other action text matches no case, and the method returns without
                    // starting another step.
                    default:
                        break;
                }
            }

            /// <summary>
            /// Removes the file at the row's destination path and counts the row as done whether or
            /// not the file existed, then moves on to the next row or to finishWork.
            /// </summary>
            private void deleteFile()
            {
                try
                {
                    string destinationFiledir = lvItems.Items[index].SubItems[2].Text;
                    bool exist = File.Exists(destinationFiledir);
                    if (exist)
                    {
                        File.Delete(destinationFiledir);
                    }
                    // Adds this row's 100 to the install bar and clears the download bar, which
                    // delete actions never fill.
                    pbInstall.Increment(100);
                    this.pbDownload.Value = 0;
                    currItem = lvItems.Items[index];
                    currItem.SubItems[1].Text = 100 + "%";

                    // Advances before the bound check: with 4 rows, finishing index 3 makes index
                    // 4, the test 3 >= 4 fails, and finishWork runs.
                    index++;
                    if (lvItems.Items.Count - 1 >= index)
                    {
                        checkAction();
                    }
                    else
                    {
                        finishWork();
                    }
                }
                catch (Exception)
                {
                    // The exception propagates to whoever called checkAction, with index still on
                    // this row.
                    throw;
                }
            }

            /// <summary>
            /// Same steps as deleteFile, but the recursive flag removes the destination directory
            /// together with everything under it.
            /// </summary>
            private void deleteDirectory()
            {
                try
                {
                    string destinationFiledir = lvItems.Items[index].SubItems[2].Text;
                    bool exist = System.IO.Directory.Exists(destinationFiledir);
                    if (exist)
                    {
                        System.IO.Directory.Delete(destinationFiledir, true);
                    }
                    pbInstall.Increment(100);
                    this.pbDownload.Value = 0;
                    currItem = lvItems.Items[index];
                    currItem.SubItems[1].Text = 100 + "%";

                    index++;
                    if (lvItems.Items.Count - 1 >= index)
                    {
                        checkAction();
                    }
                    else
                    {
                        finishWork();
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }

            /// <summary>
            /// Launches the downloaded file at the row's destination path without waiting for it to
            /// exit, so the updater goes on with the next row while the setup runs.
            /// </summary>
            private void startSetup()
            {
                try
                {
                    System.Diagnostics.ProcessStartInfo prcStartInfo = new System.Diagnostics.ProcessStartInfo
                    {
                        FileName = lvItems.Items[index].SubItems[2].Text
                    };
                    var prc = new System.Diagnostics.Process { StartInfo = prcStartInfo };
                    prc.Start();
                }
                catch (Exception)
                {
                    throw;
            }
            }

            /// <summary>
            /// Same launch as startSetup, used for the "start" action.
            /// </summary>
            private void startFile()
            {
                try
                {
                    System.Diagnostics.ProcessStartInfo prcStartInfo = new System.Diagnostics.ProcessStartInfo
                    {
                        FileName = lvItems.Items[index].SubItems[2].Text
                    };
                    var prc = new System.Diagnostics.Process { StartInfo = prcStartInfo };
                    prc.Start();
                }
                catch (Exception)
                {
                    throw;
                }
            }

            /// <summary>
            /// Writes the prefixed text into the large label at the top of the form.
            /// </summary>
            private void SetStatus(string p)
            {
                lblStatus.Text = string.Format("Status: {0}", p);
            }

            /// <summary>
            /// Starts an asynchronous download of the current row's file from its Link address to
            /// its destination path. Any existing file is kept as a backup with the ".old" suffix
            /// until the completed handler either drops it or restores it.
            /// </summary>
            private void DownloadFile()
            {
                WebClient downloadClient = new WebClient();
                // Both handlers are attached before the download starts, so no progress or
                // completion event is missed.
                downloadClient.DownloadProgressChanged += downloadClient_DownloadProgressChanged;
                downloadClient.DownloadFileCompleted += downloadClient_DownloadFileCompleted;

                ListViewItem currItem = lvItems.Items[index];

                //get values from item
                string currName = currItem.SubItems[0].Text;
                this.SetStatus("Downloading...");
                currItem.SubItems[1].Text = "Downloading...";
                baseUrl = currItem.SubItems[4].Text;
                string destination = lvItems.Items[index].SubItems[2].Text;
                string uriString = string.Format(@"{0}{1}", baseUrl, currName);


                // The existing file is renamed rather than overwritten so the completed handler
                // can put it back if the download fails; an older backup is removed first because
                // File.Move fails when the target already exists.
                if (File.Exists(destination))
                {
                    if (File.Exists(destination + ".old"))
                    {
                        File.Delete(destination + ".old");
                    }
                    File.Move(destination, destination + ".old");
                }

                downloadClient.Credentials = new NetworkCredential("<ftp-user>", "<ftp-password>");
                FtpWebRequest request =
                    WebRequest.Create(uriString) as FtpWebRequest;
                request.Credentials = new NetworkCredential("<ftp-user>", "<ftp-password>");
                // The FTP SIZE command returns the file size without transferring the file; that
                // size becomes the denominator of the progress percentage.
                request.Method = "SIZE";
                FtpWebResponse response = request.GetResponse() as FtpWebResponse;
                length = response.ContentLength;
                response.Close();

                //directory check
                if (!System.IO.Directory.Exists(Path.GetDirectoryName(destination)))
                {
                    // Creates the destination folder and any missing parents so the download has
                    // somewhere to write.
                    System.IO.Directory.CreateDirectory(Path.GetDirectoryName(destination));
                }

                // Returns as soon as the transfer starts; the rest of this row's work happens in
                // downloadClient_DownloadFileCompleted.
                downloadClient.DownloadFileAsync(new Uri(uriString), destination);
               
               
                

            }

            /// <summary>
            /// Finishes a download. On failure it restores the backup and closes the form.
            /// Otherwise it drops the backup, counts the row as done, launches the file if the
            /// action asks for that, and continues with the next row or with finishWork.
            /// </summary>
            private void downloadClient_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
            {
                ((WebClient)sender).Dispose();
                // Reads the same row that DownloadFile used, since index has not moved yet.
                string destination = lvItems.Items[index].SubItems[2].Text;
                if (e.Error != null)
                {
                    // the download failed: the file kept as .old goes back in its place
                    File.Delete(destination);
                    if (File.Exists(destination + ".old"))
                    {
                        File.Move(destination + ".old", destination);
                    }
                    // After an error the form closes without calling finishWork, so no completion
                    // report is sent and AppRestart keeps its value.
                    MessageBox.Show(e.Error.Message);
                    Close();
                    return;
                }
                try
                {
                    // A failure to delete the backup is ignored, so a locked ".old" file does not
                    // stop the run.
                    if (File.Exists(destination + ".old"))
                    {
                        File.Delete(destination + ".old");
                    }
                }
                catch { }
              // Adds this row's 100 to the install bar and clears the download bar for the next
              // file.
              pbInstall.Increment(100);
                this.pbDownload.Value = 0;

                string action = lvItems.Items[index].SubItems[3].Text;

                // "copy" matches neither case, so a copied file is only saved, while "setup" and
                // "start" also launch it from its destination path.
                switch (action)
                {
                    case "setup":
                        startSetup();
                        break;

                    case "start":
                        startFile();
                        break;

                }



                //finish
                index++;
                // Same bound check as in the delete methods: the next row is dispatched, or
                // finishWork runs after the last one.
                if (lvItems.Items.Count - 1 >= index)
                {
                checkAction();
                }
                else
                {
                finishWork();
                }
            }

            /// <summary>
            /// Turns the received byte count into a whole percentage of the size taken from the
            /// SIZE reply and shows it on the download bar and in the row's Status column.
            /// </summary>
            private void downloadClient_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
            {
                double downloadBits = e.BytesReceived;
                double downloadBitsTotal = length;
                // A reported size of 0 counts as complete. Otherwise, 512000 of 2048000 bytes
                // gives 25.0, which the cast below truncates to 25.
                double percentage = downloadBitsTotal == 0 ? 100 : (downloadBits / downloadBitsTotal) * 100;

                int currentvalue = (int)percentage;
                pbDownload.Value = currentvalue;
                // Invoke runs the row update on the thread that owns the list view and waits for
                // it to finish before returning.
                this.Invoke((MethodInvoker)(() =>
                    {

                        currItem = lvItems.Items[index];
                        currItem.SubItems[1].Text = currentvalue + "%";
                    }
        ));
    }

            /// <summary>
            /// Builds and checks the work list before any file is changed. It fetches the
            /// Freischaltlevel, turns each entry into a row with a full destination path, confirms
            /// that every file to be downloaded exists on the FTP server, and then starts the first
            /// row.
            /// </summary>
            private void frmUpdater_Load(object sender, EventArgs e)
        {
            // Freischaltinfos abrufen
            if (!String.IsNullOrEmpty(Freischaltpfad))
            {
                // With Freischaltpfad set, the level is read from Installationsrueckmeldung after
                // GetFreischaltinfos has run.
                Installationsrueckmeldung installationsrueckmeldung = new Installationsrueckmeldung()
                {
                    secure_key = this.secure_key,
                    Freischaltpfad = this.Freischaltpfad,
                };
                installationsrueckmeldung.GetFreischaltinfos();
                Freischaltlevel = installationsrueckmeldung.GetFreischaltlevel;
            }
            else
            {
                Freischaltlevel = "Freischaltlevel=nicht vorhanden";
            }

                if (localInfoFile.UpdateFileCollection.Count != 0)
                {
                    foreach (UpdateFileInfo info in localInfoFile.UpdateFileCollection)
                    {
                        // The destination is the special folder, then the entry's folder, then its
                        // name; "[ProgramFiles]", "App\bin" and "tool.exe" give the program files
                        // path followed by "App\bin\tool.exe".
                        string strFullSpecialFolderPath = getSpecialFolder(info.SpecialFolder);
                        string strFileDestinationFolder = Path.Combine(info.destinationFolder, info.name);
                        strFileDestinationFolder = Path.Combine(strFullSpecialFolderPath, strFileDestinationFolder);

                    // The file named by UpdateHistoryPDFName gets no row when the level is one of
                    // these three values; every other entry, and that file at any other level, is
                    // added.
                    if ((Freischaltlevel == "Freischaltlevel=1" || Freischaltlevel == "Freischaltlevel=0" || Freischaltlevel == "") && info.name == UpdateHistoryPDFName)
                    { }
                    else
                    {
                        // This column order fixes the SubItems indexes read elsewhere: 0 name, 1
                        // status, 2 path, 3 action, 4 link, 5 description.
                        lvItem = new ListViewItem(new string[] {info.name, "Waiting...",
                                strFileDestinationFolder,info.action, info.Link, info.description });
                        this.lvItems.Items.Add(lvItem);
                    }
                }
                }

        // Checks every row that needs a download before the first row is processed, so a missing
        // file stops the update before anything is deleted or replaced.
        for (int i = 0; i < lvItems.Items.Count; i++) 
        {
          ListViewItem currItem = lvItems.Items[i];
          //get values from item
          string currName = currItem.SubItems[0].Text;
          baseUrl = currItem.SubItems[4].Text;
          string uriString = string.Format(@"{0}{1}", baseUrl, currName);
          string action = lvItems.Items[i].SubItems[3].Text;
          // Only these three actions fetch a file, so delete rows are not checked.
          if ((action == "setup") || (action == "start") || (action == "copy"))
          {
            if (!GetRequest(uriString))
            {
              Installationsrueckmeldung installationsrueckmeldung = new Installationsrueckmeldung()
              {
                secure_key = this.secure_key,
                Configpfad = this.Configpfad,
              };
              installationsrueckmeldung.sendInfoMail(this.ProcessName, "NoFTPFile", this.VersionSoftware, this.PackageVersionSoftware, this.UpdaterVersion, this.UpdaterPackageVersion);
              // The process ends here with exit code 0 once the report is sent, without running
              // finishWork.
              Environment.Exit(0);
            }
          }
        }
                // Starts processing at row 0; nothing before this point has changed index.
                checkAction();
            }

            /// <summary>
            /// Returns true when the FTP server answers an MDTM (modification time) request for the
            /// address. It returns false on any exception, which covers a missing file as well as
            /// connection or login failures.
            /// </summary>
            private bool GetRequest(string uriString)
            {
                FtpWebRequest request =
                    (FtpWebRequest)WebRequest.Create(uriString);
                request.Credentials = new NetworkCredential("<ftp-user>", "<ftp-password>");
                request.Method = "MDTM";

                try
                {
                    FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                    response.Close();
                    return true;
                }
                catch
                {
                    return false;
                }
            }

            /// <summary>
            /// Ends the run: parses the new versions and marks the form finished. Then it either
            /// hands over to Launcher.exe and exits, or asks about a restart, sends the completion
            /// report and closes.
            /// </summary>
            private void finishWork()
            {
                try
                {
                    // Version.Parse throws on a missing or malformed string; the catch below then
                    // shows the message and closes the form without a report.
                    Version newVersion = Version.Parse(this.localInfoFile.VersionString);
                    Version newPackageVersion = Version.Parse(this.localInfoFile.PackageVersionString);
                    pbDownload.Value = 100;
                    this.SetStatus("Finished!");
                    if (UpdateforUpdater)
                    {
                        System.Diagnostics.ProcessStartInfo prcStartInfo = new System.Diagnostics.ProcessStartInfo();
                    prcStartInfo.FileName = @"Launcher.exe";
                        var prc = new System.Diagnostics.Process();
                        prc.StartInfo = prcStartInfo;
                        prc.Start();
                        // The process exits right after starting the launcher, so no report is
                        // sent.
                        Environment.Exit(0);
                    }
                    else
                    {
                        // Uses the last processed row. When index is 0, as after an empty update
                        // file, the action is an empty string and the question is asked.
                        string lastAction = index > 0 ? lvItems.Items[index - 1].SubItems[3].Text : "";
                        // After a setup row the prompt is skipped, so AppRestart stays as it was.
                        if (lastAction != "setup")
                        {
                            DialogResult result =
                            MessageBox.Show(
                                "You must restart your application to apply these changes." +
                                 Environment.NewLine + "Before restarting, save or finish your work!" +
                                     Environment.NewLine + Environment.NewLine + "Restart application now?",
                                          "The updates were successfully installed",

                                      MessageBoxButtons.YesNo, MessageBoxIcon.Question);

                            if (result == DialogResult.Yes)
                            {
                                // The shown code only ever sets this to true; status() then
                                // returns true for the rest of the process.
                                frmUpdater.AppRestart = true;
                            }
                        }
                    Installationsrueckmeldung installationsrueckmeldung = new Installationsrueckmeldung()
                    {
                        secure_key = this.secure_key,
                        Configpfad = this.Configpfad,
                    };
                    // Reports the versions just installed, parsed from the update file, together
                    // with the updater's own versions.
                    installationsrueckmeldung.sendInfoMail(this.ProcessName, "Update", newVersion, newPackageVersion, this.UpdaterVersion,this.UpdaterPackageVersion);
                    Close();

                }
            }
                catch (Exception e)
                {
                    // Any failure in the steps above, including one thrown by sendInfoMail, is
                    // shown to the user and the form closes.
                    MessageBox.Show(e.Message);
                    Close();
                }
            }

            /// <summary>
            /// Lets the caller learn, after the form has closed, whether the user agreed to restart
            /// the application.
            /// </summary>
            public static bool status()
            {
                return AppRestart;
            }
        }
    }

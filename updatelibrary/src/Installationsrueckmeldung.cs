/*
 * Reads two line-oriented files and uses them to set an unlock level and to send a mail summary.
 * Each line in those files is Base64 text of a Rijndael ciphertext keyed by the MD5 hash of
 * secure_key. GetFreischaltinfos fills slots 0–4 of the shared UserInstallationInfo array from
 * Freischaltpfad. It then checks the fifth line against a number built from the current account,
 * the system volume serial and the host name. sendInfoMail fills slots 5–19 from Configpfad and
 * the passed versions, then mails a message whose attachment lists all twenty slots.
 * GetFreischaltinfos must run first for the unlock data to appear in that attachment; otherwise
 * those lines are empty.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Mail;
using System.Security.Cryptography;
using System.Security.Principal;
using System.IO;
using System.Management;
using System.Windows.Forms;

namespace updatelibrary
{
    public class Installationsrueckmeldung
    {
        /// <summary>
        /// Neuer geheimer SchlÃ¼ssel
        /// </summary>
        public string secure_key { get; set; }

        /// <summary>
        /// Path of the file read by GetFreischaltinfos; it must have at least five lines, otherwise
        /// nothing is read from it.
        /// </summary>
        public string Freischaltpfad { get; set; }

        /// <summary>
        /// Path of the file read by sendInfoMail; a null or empty path, a missing file or fewer
        /// than ten lines leaves slots 5–14 as they were.
        /// </summary>
        public string Configpfad { get; set; }

        /// <summary>
        /// Slot layout shared by both public methods: 0–4 come from the unlock file, with slot 4
        /// replaced by the level text, and 5–14 come from the config file (9 last name, 10 given
        /// name, 14 sender). Slot 15 holds the section header and 16–19 the version lines. Slots
        /// never filled stay null and become blank lines in the attachment.
        /// </summary>
        private string[] UserInstallationInfo = new string[20];

        /// <summary>
        /// Stays empty until GetFreischaltinfos processes a file with enough lines; after that it
        /// holds the "Freischaltlevel=n" text returned by GetFreischaltlevel.
        /// </summary>
        private string Freischaltlevel = "";

        /// <summary>
        /// Adds each character's UTF-16 code times 915734, so character order does not change the
        /// result. For "AB" the result is (65 + 66) × 915734 = 119961154, the same as for "BA".
        /// </summary>
        private long generateCode(string _coding)
        {
            long codenumber = 0;
            int _codelenght = _coding.Length;

            for (int i = 0; i < _codelenght; i++)
            {
                char buchstabe = _coding[i];

                codenumber += Convert.ToInt64(buchstabe) * 915734;

            }

            return codenumber;
        }

        /// <summary>
        /// Liest die Seriennummer einer Festplattenpartition
        /// </summary>
        /// <param name="drive">
        /// pfad
        /// </param>
        /// <returns></returns>
        private String GetDriveSerialNumber(String drive)
        {
            String disk = String.Empty;

            // For a path like C:\Windows\System32 the root is "C:\", and removing the backslash
            // gives "C:", the form matched against Win32_LogicalDisk.Name. Single quotes are
            // escaped so the WQL string literal stays intact.
            String path = System.IO.Path.GetPathRoot(drive);
            path = path.Replace("\\", string.Empty);
            path = path.Replace("'", "\\'");
            ManagementObjectSearcher diskPartition = new ManagementObjectSearcher("SELECT VolumeSerialNumber FROM Win32_LogicalDisk Where Name = '" + path + "'");
            ManagementObjectCollection diskCollection = diskPartition.Get();

            // If several volumes match, the last one wins; if none matches, the method returns an
            // empty string.
            foreach (ManagementObject diskInfo in diskCollection)
            {
                disk = diskInfo["VolumeSerialNumber"].ToString();
            }
            return disk;
        }

       

        public void GetFreischaltinfos()
        {
            // A missing file or fewer than five lines leaves both the array and Freischaltlevel
            // untouched; lines after the fifth are ignored.
            if (File.Exists(Freischaltpfad))
            {

                string[] FreischaltinfoDatei = File.ReadAllLines(Freischaltpfad);

                if (FreischaltinfoDatei.Length >= 5)
                {
                    for (int i = 0; i < 5; i++)
                    {
                        // Malformed Base64 or ciphertext makes decryption throw, and that
                        // exception propagates out of this method.
                        UserInstallationInfo[i] = Entschluesseln(FreischaltinfoDatei[i]);
                    }

                    string FreischaltcodeString = UserInstallationInfo[4];

                    string pfad = GetDriveSerialNumber(Directory.GetDirectoryRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)));
                    string netzwerkpfad = WindowsIdentity.GetCurrent().Name;

                    string host = Dns.GetHostName().ToUpper();

                    // The machine identity joins the account name, the system volume serial and
                    // the upper-cased host name with backslashes, and generateCode then reduces it
                    // to one number.
                    string _coding = netzwerkpfad + "\\" + pfad + "\\" + host;
                    long codenumber = generateCode(_coding);

                    // One fixed literal as the fifth line sets level 4 without the machine check.
                    // Any other text must parse as a long, otherwise Convert.ToInt64 throws out of
                    // this method.
                    long FreischaltSysteminfoLong = codenumber;

                    //Freischalt all
                    if (FreischaltcodeString == "83$ndtF56?G%!#3")
                    {
                        UserInstallationInfo[4] = "Freischaltlevel=4";
                    }
                    else
                    {
                        // Because of Math.Abs, the stored number may lie above or below the
                        // machine code. For example, code 5000000000 and stored 2425055659 give a
                        // difference of 2574944341, which selects level 1. A difference matching
                        // none of the four constants gives level 0.
                        long difference = FreischaltSysteminfoLong - (Convert.ToInt64(FreischaltcodeString));

                        if (Math.Abs(difference) == 2574944341)
                        {
                            UserInstallationInfo[4] = "Freischaltlevel=1";
                        }
                        else if (Math.Abs(difference) == 1895420764)
                        {
                            UserInstallationInfo[4] = "Freischaltlevel=2";
                        }
                        else if (Math.Abs(difference) == 1462570148)
                        {
                            UserInstallationInfo[4] = "Freischaltlevel=3";
                        }
                        else if (Math.Abs(difference) == 1276493743)
                        {
                            UserInstallationInfo[4] = "Freischaltlevel=4";
                        }
                        else
                        {
                            UserInstallationInfo[4] = "Freischaltlevel=0";
                        }
                    }

                    // Slot 4 now holds the level text instead of the decrypted fifth line, so only
                    // the level text reaches the mail attachment.
                    Freischaltlevel = UserInstallationInfo[4];
                }
            }
        }


        /// <summary>
        /// Returns an empty string until GetFreischaltinfos has handled a file with at least five
        /// lines.
        /// </summary>
        public string GetFreischaltlevel
        {
            get { return Freischaltlevel; }
        }

        /// <summary>
        /// Message selects the body text: "Installation", "Update" or "NoFTPFile". Any other value
        /// still sends the mail, but with an empty body and slot 15 unchanged. Reading, decrypting
        /// and sending all run inside a catch that discards every exception, so the caller gets no
        /// indication of failure.
        /// </summary>
        public void sendInfoMail(string ProcessName, string Message, Version VersionSoftware, Version PackageVersionSoftware, Version VersionUpdater, Version PackageVersionUpdater)
        {
            try
            {
                if ((!string.IsNullOrEmpty(Configpfad)) && File.Exists(Configpfad))
                {
                    string[] Configline = System.IO.File.ReadAllLines(Configpfad);
                    if (Configline.Length >= 10)
                    {
                        for (int i = 0; i < 10; i++)
                        {
                            UserInstallationInfo[i + 5] = Entschluesseln(Configline[i]);
                        }
                    }
                }

                // Placeholders are used when slots 10 and 9 are null or empty, for example when no
                // config file was read.
                string GivenName = "___";
                string LastName = "___";
                string FromAdress = "SoftwareInfo@vendor.example";

                if (!string.IsNullOrEmpty(UserInstallationInfo[10]))
                {
                    GivenName = UserInstallationInfo[10];
                }
                if (!string.IsNullOrEmpty(UserInstallationInfo[9]))
                {
                    LastName = UserInstallationInfo[9];
                }

                if (!string.IsNullOrEmpty(UserInstallationInfo[14]))
                {
                    FromAdress = UserInstallationInfo[14];
                }

                MailMessage mail = new MailMessage(FromAdress, "Softwareinfo@vendor.example");

                mail.Subject = ProcessName + " Installationsinfo";

                switch (Message)
                {
                    case "Installation":
                        UserInstallationInfo[15] = "[Installation Info]";

                        mail.Body = "Hallo," + Environment.NewLine +
                            "es wurde eine Neuinstallation der " + ProcessName + " Software des Benutzers " +
                            GivenName + " " + LastName + Environment.NewLine + " durchgeführt." + Environment.NewLine + Environment.NewLine +
                            "[Installation Info]" + Environment.NewLine +
                            "Version=" + VersionSoftware + Environment.NewLine + "PackageVersion=" + PackageVersionSoftware +

                            Environment.NewLine +
                            "Updater Version=" + VersionUpdater +
                            Environment.NewLine + "Updater PackageVersion=" + PackageVersionUpdater;
                        break;

                    case "Update":
                        UserInstallationInfo[15] = "[Update Info]";
                        mail.Body = "Hallo," + Environment.NewLine +
                            "es wurde ein Update der " + ProcessName + " Software des Benutzers " +
                            GivenName + " " + LastName + Environment.NewLine + " durchgeführt." + Environment.NewLine + Environment.NewLine +
                            "[Update Info]" + Environment.NewLine + "Version=" + VersionSoftware + Environment.NewLine + "PackageVersion=" + PackageVersionSoftware +

                             Environment.NewLine + 
                            "Updater Version=" + VersionUpdater +
                            Environment.NewLine + "Updater PackageVersion=" + PackageVersionUpdater;
                        break;

                    case "NoFTPFile":
                        UserInstallationInfo[15] = "[Update Info]";
                        mail.Body = "Hallo," + Environment.NewLine +
                            "es wurde ein Update Fehler der " + ProcessName + " Software des Benutzers " +
                            GivenName + " " + LastName + Environment.NewLine + " erkannt. " +
                            "Möglicherweise fehlt min. eine Update Datei auf dem Server." + Environment.NewLine + Environment.NewLine +
                            "[Update Info]" + Environment.NewLine + "Version=" + VersionSoftware + Environment.NewLine + "PackageVersion=" + PackageVersionSoftware +
                            Environment.NewLine +
                            "Updater Version=" + VersionUpdater +
                            Environment.NewLine + "Updater PackageVersion=" + PackageVersionUpdater;
                        break;

                    default:
                        break;
                }

                // A null Version concatenates as empty text, so the line would read just
                // "Version=".
                UserInstallationInfo[16] = "Version=" + VersionSoftware;
                UserInstallationInfo[17] = "PackageVersion=" + PackageVersionSoftware;
                UserInstallationInfo[18] = "Updater Version=" + VersionUpdater;
                UserInstallationInfo[19] = "Updater PackageVersion=" + PackageVersionUpdater;

                string InfoString = "";
                // Builds twenty lines, one per slot, with null slots becoming blank lines.
                for (int i = 0; i < UserInstallationInfo.Length; i++)
                {
                    InfoString = InfoString + UserInstallationInfo[i] + Environment.NewLine;
                }

                MemoryStream memorystream = new MemoryStream();
                byte[] bytes = Encoding.UTF8.GetBytes(InfoString);
                memorystream.Write(bytes, 0, bytes.Length);
                // Rewinds the stream so the attachment reads its content from the first byte.
                memorystream.Seek(0, SeekOrigin.Begin);

                System.Net.Mime.ContentType ct = new System.Net.Mime.ContentType();
                ct.MediaType = System.Net.Mime.MediaTypeNames.Application.Octet;
                // The attachment is named from the user names, the package version and the sender,
                // with ".info" appended below.
                string _name = LastName + " " + GivenName + " " + PackageVersionSoftware + " " + FromAdress;
                if (string.IsNullOrEmpty(_name))
                {
                    _name = ProcessName + "Installation";
                }

                ct.Name = _name + ".info";

                Attachment attachment = new Attachment(memorystream, ct);

                mail.Attachments.Add(attachment);

                // Disposing the message also disposes its attachment and the memory stream behind
                // it.
                using (mail)
                using (SmtpClient client = new SmtpClient("mail.your-server.de"))
                {
                    client.DeliveryMethod = SmtpDeliveryMethod.Network;

                    client.Credentials = new NetworkCredential("mailuser@vendor.example", "<smtp-password>");
                    client.Send(mail);
                }
            }
            catch (Exception)
            { }
        }

        private string Verschluesseln(string Zu_verschluesseln)
        {
            if(string.IsNullOrEmpty(Zu_verschluesseln))
            {
                Zu_verschluesseln = "";
            }

            RijndaelManaged Verschluesseler = new RijndaelManaged();
            MD5CryptoServiceProvider md5CryptoService = new MD5CryptoServiceProvider();

            try
            {
                //BerechnungsSchlüssel erzeugen
                byte[] keyArray = md5CryptoService.ComputeHash(System.Text.Encoding.UTF8.GetBytes(secure_key));
                md5CryptoService.Clear();

                //VerschlüsselungsKlasse Einstellen
                Verschluesseler.Key = keyArray;
                Verschluesseler.GenerateIV();
                byte[] IV = Verschluesseler.IV;

                MemoryStream msEncrypt = new MemoryStream();

                msEncrypt.Write(IV, 0, IV.Length);

                //Verschlüsselung Anwenden
                //Stream ist mit Rückgabewert verbunden
                CryptoStream csEncrypt = new CryptoStream(msEncrypt,
                    Verschluesseler.CreateEncryptor(),
                    CryptoStreamMode.Write);

                byte[] Klartext = System.Text.Encoding.UTF8.GetBytes(Zu_verschluesseln);
                //bytes werden in den Stream geschrieben
                csEncrypt.Write(Klartext, 0, Klartext.Length);
                csEncrypt.FlushFinalBlock();


                byte[] bResultendeBytes = msEncrypt.ToArray();

                csEncrypt.Close();
                Verschluesseler.Clear();

                return Convert.ToBase64String(bResultendeBytes);
            }
            catch (Exception ex)
            {
                throw;
            }

        }

        /// <summary>
        /// Reverses the stored format: the Base64 text decodes to a 16-byte IV followed by
        /// ciphertext. The key is the MD5 hash of secure_key, which must equal the value used when
        /// the line was written. Null or empty input returns an empty string without decrypting.
        /// </summary>
        private string Entschluesseln(string Zu_Entschluesseln)
        {
            try
            {
                if (!string.IsNullOrEmpty(Zu_Entschluesseln))
                {
                    RijndaelManaged Entschluesseler = new RijndaelManaged();
                    const int nBytesInIvPlusBegleitdaten = 16;

                    MD5CryptoServiceProvider md5CryptoService = new MD5CryptoServiceProvider();

                    byte[] keyArray = md5CryptoService.ComputeHash(System.Text.Encoding.UTF8.GetBytes(secure_key));
                    md5CryptoService.Clear();

                    byte[] verschluesselxbytes = Convert.FromBase64String(Zu_Entschluesseln);

                    MemoryStream msDecrypt = new MemoryStream(verschluesselxbytes);

                    byte[] IV = new byte[nBytesInIvPlusBegleitdaten];
                    msDecrypt.Read(IV, 0, nBytesInIvPlusBegleitdaten);

                    Entschluesseler.IV = IV;
                    Entschluesseler.Key = keyArray;

                    CryptoStream csDecrypt = new CryptoStream(msDecrypt,
                                                        Entschluesseler.CreateDecryptor(),
                                                        CryptoStreamMode.Read);

                    // Puffer mit ausreichender Größe für den entschlüsselten Text erzeugen
                    byte[] bytes = new byte[msDecrypt.Length - nBytesInIvPlusBegleitdaten];
                    // The buffer is the total length minus the IV, which is never smaller than the
                    // plaintext because padding only adds bytes; the returned count trims the
                    // slack. For example, "Hallo" encrypts to one 16-byte block, so 32 bytes
                    // decode, a 16-byte buffer is made and 5 bytes are read.
                    int AnzahBytes = csDecrypt.Read(bytes, 0, bytes.Length);

                    csDecrypt.Close();
                    Entschluesseler.Clear();
                    // Mit der Anzahl der zurückgegebenen bytes skalieren

                    return Encoding.UTF8.GetString(bytes, 0, AnzahBytes);

                }
                return "";
            }
            catch (Exception ex)
            {
                throw;
            }

        }
    }
}

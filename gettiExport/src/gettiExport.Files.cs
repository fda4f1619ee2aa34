/*
 * Provides file helpers for the exchange: zip archiving into ARCHIVE subfolders, MD5 hashing,
 * line-ending rewriting and SFTP transfers. The zipIsWorking flag is set by zip_SaveProgress and
 * polled by WaitForZip after each save. sshCp is created and connected by CheckSFTP, which the
 * other SFTP methods call first before reusing the same client.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;

using SharpSsh;
using System.IO;

namespace gettiExport
{
    public partial class gettiExport
    {
        /// <summary>
        /// Polls up to 1000 times with 10 ms sleeps, roughly 10 s plus DoEvents time, and returns
        /// as soon as the flag clears. On timeout it only logs and does not throw.
        /// </summary>
        private void WaitForZip()
        {
            for(int i=0;i<1000;i++){
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
                if (!zipIsWorking)
                    return;
            }
            JalreTia.Managers.Logger.RegisterMessage(this, new TimeoutException("Creating ZIP timeout!"));
        }

        private static FileStream GetFileStream(string pathName)
        {
            // FileShare.ReadWrite lets the hash read a file another process still holds open for
            // writing.
            return new FileStream(pathName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        }

        // Notice that this method is used only for convert MD5 byte[] to string

        private string FormattedMD5(string filePath)
        {
            // Builds space-separated decimal bytes, so a hash starting with bytes 1 and 171 reads
            // "1 171 ...".
            string result = "";
            FileStream file = null;
            using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create())
            {
                file = GetFileStream(filePath);
                byte[] hash = md5.ComputeHash(file);
                file.Close();

                foreach (byte b in hash)
                {
                    result += b.ToString() + " ";
                }
            }
            return result.Trim();
        }

        /// <summary>
        /// Hashes the file's text decoded by StreamReader and re-encoded with defaultEncoding
        /// (UTF-8), not the raw bytes, so a leading byte-order mark does not count. The bytes are
        /// joined without separators ("1171..."), which is a different format from FormattedMD5.
        /// </summary>
        private bool CompareMD5(string filePath, string decimalStringMD5)
        {
            string result = "";
            using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create())
            {
                string content;
                using (StreamReader sr = new StreamReader(filePath))
                    content = sr.ReadToEnd();
                byte[] hash = md5.ComputeHash(defaultEncoding.GetBytes(content));
                foreach (byte b in hash)
                {
                    result += b.ToString();
                }
            }
            return (decimalStringMD5 == result);
        }

        /// <summary>
        /// Inserts \r before each \n that lacks one: "a\nb\r\nc" becomes "a\r\nb\r\nc". The i == 0
        /// test keeps index -1 from being read, and the file is rewritten in place.
        /// </summary>
        private void AddCR(string filePath)
        {
            char[] fileContent;
            using (StreamReader sr = new StreamReader(filePath))
            {
                fileContent = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }
            System.Collections.Generic.List<char> newfileContent = new List<char>();
            for (int i = 0; i < fileContent.Length; i++)
            {
                if ((fileContent[i] == '\n') && ((i == 0) || (fileContent[i - 1] != '\r')))
                    newfileContent.Add('\r');
                newfileContent.Add(fileContent[i]);
            }

            using (TextWriter sw = new StreamWriter(filePath, false))
            {
                sw.Write(newfileContent.ToArray());
                sw.Flush();
                sw.Close();
            }
        }

        /// <summary>
        /// Removes every \r in the file, including ones not followed by \n, and rewrites the file
        /// in place.
        /// </summary>
        private void RemoveCR(string filePath)
        {
            char[] fileContent;
            using (StreamReader sr = new StreamReader(filePath))
            {
                fileContent = sr.ReadToEnd().ToCharArray();
                sr.Close();
            }

            System.Collections.Generic.List<char> newfileContent = new List<char>();
            for (int i = 0; i < fileContent.Length; i++)
            {
                if (fileContent[i] != '\r')
                    newfileContent.Add(fileContent[i]);
            }

            using (TextWriter sw = new StreamWriter(filePath, false))
            {
                sw.Write(newfileContent.ToArray());
                sw.Flush();
                sw.Close();
            }
        }

        /// <summary>
        /// Zips every file directly inside GlobalExchangeFolder\folderToArchive into
        /// ARCHIVE\folderToArchive\yyyy_MM_dd_HHmmss.zip. No zip is written for an empty folder.
        /// </summary>
        private void MakeArchive(string folderToArchive, bool deleteAfterOperation) {
            string FileName = "";
            try
            {
                string[] Files;
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);
                    Files = System.IO.Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive);
                    foreach (string file in Files)
                    {
                        FileName = Path.GetFileName(file);
                        // Each entry is renamed to the bare file name, so the archive stores no
                        // directory path.
                        zip.AddFile(GlobalExchangeFolder + @"\" + folderToArchive + @"\" + FileName).FileName = FileName;
                    }
                    if (!System.IO.Directory.Exists(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive))
                        System.IO.Directory.CreateDirectory(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive);

                    if (zip.Count > 0)
                        zip.Save(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + folderToArchive + @"\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
                WaitForZip();
                if (deleteAfterOperation)
                {
                    // Deletes only files that still exist and were part of the archived listing,
                    // so files that arrived after the listing stay.
                    Files = Array.FindAll(System.IO.Directory.GetFiles(GlobalExchangeFolder + @"\" + folderToArchive), delegate(string f) { return Array.IndexOf(Files, f) >= 0; });
                    foreach (string file in Files)
                    {
                        System.IO.File.Delete(file);
                    }
                }
            }
            catch (Exception ex)
            {
                JalreTia.Managers.Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Same as the folder overload, but it archives an explicit list from any location into
        /// ARCHIVE\archiveFolderName. With deletion on, it deletes the listed files, enumerating
        /// filesList a second time.
        /// </summary>
        private void MakeArchive(IEnumerable<String> filesList, string archiveFolderName, bool deleteAfterOperation)
        {
            string FileName = "";
            try
            {
                using (ZipFile zip = new ZipFile())
                {
                    zip.SaveProgress += new EventHandler<SaveProgressEventArgs>(zip_SaveProgress);

                    foreach (string file in filesList)
                    {
                        FileName = Path.GetFileName(file);
                        zip.AddFile(file).FileName = FileName;
                    }
                    if (!System.IO.Directory.Exists(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + archiveFolderName))
                        System.IO.Directory.CreateDirectory(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + archiveFolderName);

                    if (zip.Count > 0)
                        zip.Save(GlobalExchangeFolder + @"\" + ArchiveDirectory + @"\" + archiveFolderName + @"\" + DateTime.Now.ToString("yyyy_MM_dd_HHmmss") + ".zip");
                }
                WaitForZip();
                if (deleteAfterOperation)
                {
                    foreach (string file in filesList)
                    {
                        System.IO.File.Delete(file);
                    }
                }
            }
            catch (Exception ex)
            {
                JalreTia.Managers.Logger.RegisterMessage(this, ex.Message);
            }
        }

        /// <summary>
        /// Marks the zip as busy on every progress event and clears the flag only on
        /// Saving_Completed.
        /// </summary>
        private void zip_SaveProgress(object sender, SaveProgressEventArgs e)
        {
            zipIsWorking = true;
            System.Windows.Forms.Application.DoEvents();
            if (e.EventType == ZipProgressEventType.Saving_Completed)
                zipIsWorking = false;
        }

        /// <summary>
        /// Creates the SFTP client once from the stored address and credentials and connects on the
        /// configured port. It then polls Connected up to 1000 times at 10 ms, returning false if
        /// it never connects. A Connect exception goes to the caller.
        /// </summary>
        private bool CheckSFTP()
        {
            if (sshCp == null)
                sshCp = new Sftp(FTPServerAddress, UserLogin, UserPassword);
            if (!sshCp.Connected)
                sshCp.Connect(Convert.ToInt32(FTPServerPort));

            for (int i = 0; i < 1000; i++)
            {
                ServerActiveState = JalreTia.ServerActiveState.FTPReady;
                System.Windows.Forms.Application.DoEvents();
                if (sshCp.Connected)
                    return true;
                System.Threading.Thread.Sleep(10);
            }
            return false;
        }

        /// <summary>
        /// Downloads into folderToWatch the remote "out" entries longer than 3 characters whose
        /// names contain ".export" or ".txt".
        /// </summary>
        private bool PreProcessFTP() {
            #region SFTP
            if (!CheckSFTP())
                return false;
            System.Collections.ArrayList files = sshCp.GetFileList("out");
            List<string> filesToWatch = new List<string>();
            foreach (String file in files)
            {
                if ((file.ToString().Length > 3) && ((file.ToString().Contains(".export")) || (file.ToString().Contains(".txt"))))
                {
                    filesToWatch.Add("out/" + file);
                }
            }

            sshCp.Get(filesToWatch.ToArray(), folderToWatch);
            #endregion SFTP

            return true;
        }

        /// <summary>
        /// Uploads every local *.status file from folderToWatch into the remote "out" folder,
        /// deleting each local copy after its Put.
        /// </summary>
        private bool PostProcessFTP()
        {
            #region SFTP
            if (!CheckSFTP())
                return false;

            System.Collections.ArrayList currentRootDirectory = sshCp.GetFileList(".");
            currentRootDirectory = sshCp.GetFileList("out");

            string[] failedFiles = System.IO.Directory.GetFiles(folderToWatch, "*.status");
            foreach (String file in failedFiles)
            {
                sshCp.Put(file, @"out");
                System.IO.File.Delete(file);
            }

            #endregion SFTP
            return true;
        }
    }
}

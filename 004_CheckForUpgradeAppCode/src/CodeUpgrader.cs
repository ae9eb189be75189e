/*
 * Downloads an update zip and unpacks it over an application's install folder, reporting the
 * outcome as HTML-ready text. DoUpgrade picks the full or beta URL from a SystemVars instance,
 * which must already hold those URLs and AppInstallFolder, then passes both to
 * DownloadAndExtractZip. That method saves the archive to a temp file and extracts each entry in
 * turn. Per-entry failures are gathered into one string joined with <br> rather than stopping the
 * run, and DoUpgrade treats an empty or whitespace string as success. The temp file is deleted
 * afterwards, and a failed delete is ignored.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web.Script.Serialization;

namespace CheckForUpgrade.AppCode
{
    class CodeUpgrader
    {


        void Reset()
        {

        }


        public async Task<string> DoUpgrade(bool GetBetaVersion, SystemVars globalVars)
        {
            Reset();

            try
            {
                // Download the update package and extract it
                string downloadFile = globalVars.upgradeFileURL_FULL;
                // The beta flag only decides which of the two prepared URLs is used.
                if (GetBetaVersion) downloadFile = globalVars.upgradeFileURL_BETA;

                // Failures come back as text rather than exceptions, so most problems land in the
                // else branch, not in the catch below.
                string errors=DownloadAndExtractZip(downloadFile, globalVars.AppInstallFolder);
            
                if (string.IsNullOrWhiteSpace(errors))
                {
                    return "Update completed successfully.";
                }
                else
                {
                    return "Update completed with errors:<br>" + errors;
                }
            }
            catch (Exception ex)
            {
                return "Error:" + WebUtility.HtmlEncode(ex.Message);
            }


        }

        public static string DownloadAndExtractZip(string zipUrl, string targetDirectory)
        {
            // Holds one line per failure, so the returned string is empty when every step worked;
            // a fresh GUID gives each call its own temp file name.
            var errors = new StringBuilder();
            // Create a temporary file path
            string tempZipPath = Path.Combine(
                Path.GetTempPath(),
                Guid.NewGuid().ToString() + ".zip"
            );

            try
            {
                // Ensures the target exists; if this or the download fails, extraction is skipped
                // and a single general error is reported.
                Directory.CreateDirectory(targetDirectory);

                // Download ZIP to temp file (WebClient, .NET 4.6 safe)
                using (var client = new WebClient())
                {
                    client.DownloadFile(zipUrl, tempZipPath);
                }

                // Extract archive (ZipFile extension methods are .NET 4.6 safe)
                using (ZipArchive archive = ZipFile.OpenRead(tempZipPath))
                {
                    foreach (var entry in archive.Entries)
                    {
                        try
                        {
                            // Resolves the entry to an absolute path and compares it with the
                            // target plus one trailing separator: target C:\App gives base
                            // C:\App\, so bin/x.dll → C:\App\bin\x.dll passes, while ..\x.dll or a
                            // sibling such as C:\AppOld\x.dll fails the prefix test.
                            string destinationPath = Path.Combine(targetDirectory, entry.FullName);
                            string fullTarget = Path.GetFullPath(destinationPath);
                            string fullBase = Path.GetFullPath(targetDirectory).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;

                            // The exception is caught by the per-entry handler below, so an entry
                            // outside the folder is recorded and skipped while the remaining
                            // entries still extract.
                            if (!fullTarget.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase))
                                throw new Exception("Invalid zip path: " + entry.FullName);

                            // Directory entry
                            if (string.IsNullOrEmpty(entry.Name))
                            {
                                // An entry whose FullName ends in a slash has an empty Name and
                                // only creates its folder.
                                Directory.CreateDirectory(fullTarget);
                                continue;
                            }

                            // Parent folders are created here because an archive need not list
                            // directory entries before the files inside them.
                            Directory.CreateDirectory(Path.GetDirectoryName(fullTarget));

                            try
                            {
                                entry.ExtractToFile(fullTarget, overwrite: true);
                            }
                            catch (IOException ioEx)
                            {
                                // Locked EXE → extract alternate copy
                                if (Path.GetExtension(fullTarget).Equals(".exe", StringComparison.OrdinalIgnoreCase))
                                {
                                    // When an .exe can't be overwritten, for example while it is
                                    // running, it is written beside the original as name.exe.lck
                                    // and no error is recorded; the original file stays unchanged.
                                    string alternate = fullTarget + ".lck";
                                    entry.ExtractToFile(alternate, overwrite: true);
                                }
                                else
                                {
                                    // Other I/O failures go to the per-entry catch and are listed
                                    // under the entry's name.
                                    throw;
                                }
                            }
                        }
                        catch (Exception exFile)
                        {
                            errors.AppendLine(entry.FullName + " - " + exFile.Message + "<br>");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                errors.AppendLine("General error: " + ex.Message + "<br>");
            }
            finally
            {
                // Cleanup runs whether or not extraction succeeded, and a failed delete leaves the
                // temp file behind without changing the result.
                try
                {
                    if (File.Exists(tempZipPath))
                        File.Delete(tempZipPath);
                }
                catch
                {
                    // Ignore cleanup failures
                }
            }
            return errors.ToString();
        }

    }
}

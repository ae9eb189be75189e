/*
 * xUnit tests that drive FormUpgrade against a per-test temp folder and the per-user registry.
 * Each test seeds Settings values such as WorkingDirectory, DownloadURL and LastUpdateCheck. Some
 * serve zip payloads from a loopback HttpListener. Each then shows the form, pumps messages, and
 * asserts the title, button state, result text and the files written.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using CheckForUpgrade;
using Microsoft.Win32;
using Xunit;

namespace ZalteNo.Tests
{
    // One class: the tests share the registry, so they run one after another
    public class ZalteNoTests : IDisposable
    {
        /// <summary>
        /// A GUID-named folder keeps each test apart from folders left behind by earlier runs.
        /// Dispose deletes it recursively.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "ZalteNoTests_" + Guid.NewGuid().ToString("N"));
        readonly string inst;
        /// <summary>
        /// The tests copy this assembly under product-like names and expect " V1.0.0" to be read
        /// from those copies.
        /// </summary>
        static readonly string exe = typeof(FormUpgrade).Assembly.Location;

        public ZalteNoTests()
        {
            // Never touch the registry of the user running the tests (see ZalteNo.Tests.runsettings)
            Assert.EndsWith("ZalteNo.Tests.home", Environment.GetEnvironmentVariable("HOME"));
            // Keys are also cleared before each test, so values left by an aborted earlier run
            // cannot leak in.
            ClearKeys();
            inst = Path.Combine(dir, "inst");
            Directory.CreateDirectory(inst);
        }

        public void Dispose()
        {
            ClearKeys();
            try { Directory.Delete(dir, true); } catch { }
        }

        static void ClearKeys()
        {
            // Passing false makes a missing key a no-op instead of an exception.
            foreach (var k in new[] { "PostTran200", "PostTran50", "POSTTRANONLINE", "ZalteNo" })
                Registry.CurrentUser.DeleteSubKeyTree(@"Software\" + k, false);
        }

        static void SetKey(string product, string name, string value)
        {
            using (var k = Registry.CurrentUser.CreateSubKey(@"Software\" + product + @"\Settings")) k.SetValue(name, value);
        }

        FormUpgrade ShowForm(params string[] args)
        {
            var f = new FormUpgrade(args);
            f.Show();
            // This pumps messages for about 200 ms, so the Shown handler, and any upgrade it
            // starts, finishes before the test reads the form.
            for (int i = 0; i < 20; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(10); }
            return f;
        }

        static byte[] Zip(params string[] nameThenText)
        {
            // Arguments alternate entry name and text; Zip("Readme.txt", "full") gives one entry.
            // leaveOpen lets ToArray run after the archive is disposed, and disposal is what
            // writes the zip's central directory.
            var ms = new MemoryStream();
            using (var z = new ZipArchive(ms, ZipArchiveMode.Create, true))
                for (int i = 0; i < nameThenText.Length; i += 2)
                    using (var w = new StreamWriter(z.CreateEntry(nameThenText[i]).Open())) w.Write(nameThenText[i + 1]);
            return ms.ToArray();
        }

        // Serves the given files on a free loopback port and points DownloadURL at it
        sealed class Server : IDisposable
        {
            readonly HttpListener listener = new HttpListener();
            public readonly List<string> Requests = new List<string>();

            public Server(Dictionary<string, byte[]> files)
            {
                // Binding to port 0 lets the OS pick a free port. The listener is stopped so
                // HttpListener can take that number.
                var t = new TcpListener(IPAddress.Loopback, 0);
                t.Start();
                int port = ((IPEndPoint)t.LocalEndpoint).Port;
                t.Stop();
                string url = "http://127.0.0.1:" + port + "/";
                listener.Prefixes.Add(url);
                listener.Start();
                SetKey("ZalteNo", "DownloadURL", url);
                new System.Threading.Thread(() =>
                {
                    try
                    {
                        while (true)
                        {
                            // GetContext blocks until a request arrives. Closing the listener in
                            // Dispose makes it throw; the empty catch ends the thread.
                            var c = listener.GetContext();
                            // Keys are relative paths such as "FULL_PostTran200/Payload200.zip".
                            // They show the URL layout the upgrade requests: FULL_ or BETA_, then
                            // the product key, then the payload name.
                            string path = c.Request.Url.AbsolutePath.TrimStart('/');
                            lock (Requests) Requests.Add(path);
                            byte[] body;
                            // Unknown paths get a 404, which FailedDownload_Reported relies on.
                            if (files.TryGetValue(path, out body)) c.Response.OutputStream.Write(body, 0, body.Length);
                            else c.Response.StatusCode = 404;
                            c.Response.Close();
                        }
                    }
                    catch { }
                }) { IsBackground = true }.Start();
            }

            public void Dispose() { listener.Close(); }
        }

        [Fact]
        public void ProductFromRegistry_LastKeyWins_VersionTxtWritten()
        {
            // Two products are configured, and the title shows PostTran200, the key read last.
            // Version.txt must appear only in its folder.
            string other = Path.Combine(dir, "sage50");
            SetKey("PostTran50", "WorkingDirectory", other);
            SetKey("PostTran200", "WorkingDirectory", inst);
            File.Copy(exe, Path.Combine(inst, "PostTrans200.dll"));

            using (var f = ShowForm("/fromInstall"))
            {
                Assert.Equal("PostTrans for Sage 200 V1.0.0", f.lblTitle.Text);
                Assert.True(f.btnFull.Enabled && f.btnBeta.Enabled);
            }
            Assert.Equal(" V1.0.0", File.ReadAllText(Path.Combine(inst, "Version.txt")));
            Assert.False(File.Exists(Path.Combine(other, "Version.txt")));
        }

        [Fact]
        public void ProductFromExeName_UsesExeFolder_VersionTxtWritten()
        {
            File.Copy(exe, Path.Combine(inst, "PostTrans.dll"));
            // Here the product comes from the exe name ZalteNo_POSTTRAN50, and the exe folder is
            // the install folder.
            Assert.Equal(" V1.0.0", RunExeNamedPostTran50(inst, inst));
        }

        [Fact]
        public void ProductFromExeName_RunElsewhere_UsesItsRegistryFolder()
        {
            // The exe runs from an unrelated folder, so Version.txt must go to the registry's
            // WorkingDirectory, not next to the exe.
            string downloads = Path.Combine(dir, "downloads");
            Directory.CreateDirectory(downloads);
            SetKey("PostTran50", "WorkingDirectory", inst);
            File.Copy(exe, Path.Combine(inst, "PostTrans.dll"));
            Assert.Equal(" V1.0.0", RunExeNamedPostTran50(downloads, inst));
            Assert.False(File.Exists(Path.Combine(downloads, "Version.txt")));
        }

        // Runs ZalteNo_POSTTRAN50.exe from exeFolder; gives the Version.txt written in versionFolder
        string RunExeNamedPostTran50(string exeFolder, string versionFolder)
        {
            File.Copy(exe, Path.Combine(exeFolder, "ZalteNo_POSTTRAN50.exe"));
            string version = Path.Combine(versionFolder, "Version.txt");

            // A separate Mono process makes Application.StartupPath equal exeFolder, which the
            // form uses as AppInstallFolder. WorkingDirectory lets the bare exe name resolve.
            var p = Process.Start(new ProcessStartInfo("mono", "ZalteNo_POSTTRAN50.exe /fromInstall")
            { WorkingDirectory = exeFolder, UseShellExecute = false });
            try
            {
                // This polls up to 300 × 100 ms = 30 s for the file. The extra 200 ms lets the
                // write finish before reading.
                for (int i = 0; i < 300 && !File.Exists(version); i++) System.Threading.Thread.Sleep(100);
                System.Threading.Thread.Sleep(200);
                return File.ReadAllText(version);
            }
            finally { if (!p.HasExited) p.Kill(); }
        }

        [Fact]
        public void NoProduct_NoUpgradeOffered()
        {
            using (var f = ShowForm("/fromPT"))
            {
                Assert.False(f.productFound);
                Assert.Equal("No product found to upgrade", f.lblTitle.Text);
                Assert.False(f.btnFull.Enabled || f.btnBeta.Enabled);
                // ClearKeys removed LastUpdateCheck, so a check would be due. The empty text shows
                // that /fromPT still runs nothing without a product.
                Assert.Equal("", f.txtResult.Text);
            }
        }

        [Fact]
        public void FullUpgrade_ExtractsIntoInstallFolder()
        {
            SetKey("PostTran200", "WorkingDirectory", inst);
            var files = new Dictionary<string, byte[]> {
                { "FULL_PostTran200/Payload200.zip", Zip("Tags/ATemplateType.xml", "<tags/>", "Readme.txt", "full") } };
            using (new Server(files))
            using (var f = ShowForm("/fromInstall"))
            {
                // RunUpgrade blocks until DoUpgrade returns, so the result text is ready right
                // after PerformClick.
                f.btnFull.PerformClick();
                // "\r" is stripped so the comparison holds whatever Environment.NewLine is.
                Assert.Equal("Update completed successfully.\n\n" + f.globalVars.finishTxt, f.txtResult.Text.Replace("\r", ""));
            }
            Assert.Equal("<tags/>", File.ReadAllText(Path.Combine(inst, "Tags", "ATemplateType.xml")));
            Assert.Equal("full", File.ReadAllText(Path.Combine(inst, "Readme.txt")));
            // The upgrade stored the current time, so the three-day check is no longer due.
            Assert.False(UpdateCheckIsDue());
        }

        [Fact]
        public void BetaUpgrade_LockedExeSavedAsLck_ErrorsPerEntry_OutsideEntryRefused()
        {
            SetKey("PostTran200", "WorkingDirectory", inst);
            File.WriteAllText(Path.Combine(inst, "Tool.exe"), "old tool");
            File.WriteAllText(Path.Combine(inst, "Locked.txt"), "old text");
            var files = new Dictionary<string, byte[]> {
                { "BETA_PostTran200/Payload200.zip",
                  Zip("Tool.exe", "new tool", "Locked.txt", "new text", "../evil.txt", "outside", "Readme.txt", "beta") } };
            using (new Server(files))
            using (var f = ShowForm("/fromInstall"))
            using (File.Open(Path.Combine(inst, "Tool.exe"), FileMode.Open, FileAccess.Read, FileShare.None))
            using (File.Open(Path.Combine(inst, "Locked.txt"), FileMode.Open, FileAccess.Read, FileShare.None))
            {
                f.btnBeta.PerformClick();
                string[] lines = f.txtResult.Text.Replace("\r", "").Split('\n');
                Assert.Equal("Update completed with errors:", lines[0]);
                Assert.StartsWith("Locked.txt - ", lines[1]);
                // An entry climbing out of the install folder is refused by name, and later
                // entries such as Readme.txt are still extracted.
                Assert.Equal("../evil.txt - Invalid zip path: ../evil.txt", lines[2]);
                Assert.Equal(f.globalVars.finishTxt, lines[lines.Length - 1]);
            }
            // (Mono truncates a file it then finds locked, so the old contents are not compared)
            Assert.Equal("new tool", File.ReadAllText(Path.Combine(inst, "Tool.exe.lck")));
            Assert.Equal("beta", File.ReadAllText(Path.Combine(inst, "Readme.txt")));
            // evil.txt would land in dir, the parent of inst.
            Assert.False(File.Exists(Path.Combine(dir, "evil.txt")));
        }

        [Fact]
        public void FailedDownload_Reported()
        {
            SetKey("PostTran200", "WorkingDirectory", inst);
            // An empty file map makes every request a 404. The error text is expected to contain
            // that status.
            using (new Server(new Dictionary<string, byte[]>()))
            using (var f = ShowForm("/fromInstall"))
            {
                f.btnFull.PerformClick();
                Assert.StartsWith("Update completed with errors:\nGeneral error: ", f.txtResult.Text.Replace("\r", ""));
                Assert.Contains("404", f.txtResult.Text);
            }
        }

        [Fact]
        public void FromPT_ChecksByItself_OnlyWhenLastCheckIsThreeDaysOld()
        {
            SetKey("PostTran200", "WorkingDirectory", inst);
            var files = new Dictionary<string, byte[]> { { "FULL_PostTran200/Payload200.zip", Zip("Readme.txt", "full") } };
            using (var server = new Server(files))
            {
                // At two days old with /fromPT, nothing runs. At three days old with /fromInstall,
                // nothing runs either, since only /fromPT checks by itself. No request is made,
                // and the three-day value stays because no upgrade saved a date.
                SetKey("ZalteNo", "LastUpdateCheck", DateTime.Now.AddDays(-2).ToString("o"));
                using (var f = ShowForm("/fromPT")) Assert.Equal("", f.txtResult.Text);
                SetKey("ZalteNo", "LastUpdateCheck", DateTime.Now.AddDays(-3).ToString("o"));
                using (var f = ShowForm("/fromInstall")) Assert.Equal("", f.txtResult.Text);
                Assert.Empty(server.Requests);

                // Now the value is three days old and the switch is /fromPT, so 3 >= 3 triggers
                // exactly one download. The saved date then makes the check no longer due.
                using (var f = ShowForm("/fromPT")) Assert.StartsWith("Update completed successfully.", f.txtResult.Text);
                Assert.Single(server.Requests);
                Assert.False(UpdateCheckIsDue());
            }
        }

        static bool UpdateCheckIsDue()
        {
            return CheckForUpgrade.AppCode.SinceLastUpdateCheck.RegistryHelper.DoWeNeedToCheckForUpdate();
        }
    }
}

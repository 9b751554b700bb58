/*
 * The constructor binds a loopback TCP listener to port 0 to get a free port, releases it, and
 * runs an HttpListener there. A background thread answers each request with the body stored under
 * its path in served, or 404. Tests fill served before calling Start. Start then builds the form
 * with its application and upgrade URLs pointed at /app/ and /upgrade/ on that server. Checked
 * takes the version timer's interval turning to 600000 ms as the sign that a check has finished.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace CalibrationTests
{
    // The version check 3 s after start, against an HTTP server on loopback.
    public class VersionCheckTests : IDisposable
    {
        private readonly HttpListener server = new HttpListener();
        private readonly Dictionary<string, string> served = new Dictionary<string, string>();
        private readonly string url;
        private FormHost host;

        public VersionCheckTests()
        {
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            url = "http://127.0.0.1:" + ((IPEndPoint)free.LocalEndpoint).Port + "/";
            // Port 0 lets the system pick a free port. The listener is stopped so the HttpListener
            // can take that port.
            free.Stop();
            server.Prefixes.Add(url);
            server.Start();
            new Thread(() =>
            {
                while (server.IsListening)
                {
                    HttpListenerContext c;
                    // GetContext throws once Dispose closes the server, which ends this thread.
                    try { c = server.GetContext(); } catch (Exception) { return; }
                    string body;
                    if (served.TryGetValue(c.Request.Url.AbsolutePath, out body))
                    {
                        byte[] bytes = Encoding.UTF8.GetBytes(body);
                        c.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    }
                    else c.Response.StatusCode = 404;
                    c.Response.Close();
                }
            }) { IsBackground = true }.Start();
        }

        private void Start()
        {
            host = new FormHost(() =>
            {
                FormHost.SetStatic("mAppUrl", url + "app/");
                FormHost.SetStatic("mUpgradeExeUrl", url + "upgrade/");
            });
        }

        private bool Checked()
        {
            // The 10 s limit covers the first check, which comes 3 s after start.
            return FormHost.Until(() => host.Get<System.Windows.Forms.Timer>("timerCheckVer").Interval == 600000, 10000);
        }

        public void Dispose()
        {
            host.Dispose();
            server.Close();
        }

        [Fact]
        public void NewerAppVersionAsksToUpgradeWithTheNotesAndNeedsUpgradeExe()
        {
            served["/app/config.ini"] = "[VERSION]\r\nAppVerCode=4\r\nUpdates=读数更稳定\r\n";
            Start();
            // The test says Yes to the upgrade question and OK to the message that follows.
            using (host.Answer("Yes", "OK")) Assert.True(Checked());

            Assert.Equal("发现新版本，是否立即升级？\r\n更新点:\r\n读数更稳定", host.Messages[0]);
            // No upgrade.exe is served or present, so the upgrade cannot start.
            Assert.Equal("升级文件缺失，无法完成版本升级。", host.Messages[1]);
            // The downloaded config.ini is kept in the run directory exactly as served.
            Assert.Equal(served["/app/config.ini"], File.ReadAllText(Path.Combine(host.Dir, "config.ini")));
        }

        [Fact]
        public void NewerUpgradeVersionIsRecordedOnlyOnceUpgradeExeIsDownloaded()
        {
            served["/app/config.ini"] = "[VERSION]\r\nAppVerCode=3\r\nUpgradeVerCode=2\r\nUpgradeVerName=1.1\r\n";
            Start();
            string cached = "[VERSION]\r\nUpgradeVerCode=1\r\nUpgradeVerName=1.0\r\n";
            // The cached file is written after the form starts but before the first check 3 s
            // later.
            File.WriteAllText(Path.Combine(host.Dir, "config.ini"), cached);
            using (host.Answer("No")) Assert.True(Checked());
            // With upgrade.exe unserved, the newer upgrade version is not written into the local
            // config.
            Assert.Equal(cached, File.ReadAllText(Path.Combine(host.Dir, "config.ini")));

            served["/upgrade/upgrade.exe"] = "new upgrade";
            // A 3000 ms interval makes the timer fire again soon, and Checked waits until the
            // interval is set back to 600000.
            host.Get<System.Windows.Forms.Timer>("timerCheckVer").Interval = 3000;
            using (host.Answer("No")) Assert.True(Checked());

            Assert.Empty(host.Messages);
            Assert.Equal("new upgrade", File.ReadAllText(Path.Combine(host.Dir, "upgrade.exe")));
            string ini = File.ReadAllText(Path.Combine(host.Dir, "config.ini"));
            // The spaces around = are how the INI writer puts the keys back, unlike the cached
            // text written by the test.
            Assert.Contains("UpgradeVerCode = 2", ini);
            Assert.Contains("UpgradeVerName = 1.1", ini);
        }

        [Fact]
        public void NothingServedChangesNothing()
        {
            Start();
            using (host.Answer("No")) Assert.True(Checked());

            Assert.Empty(host.Messages);
            // With nothing served, the check creates neither config.ini nor upgrade.exe, so only
            // the log remains.
            Assert.Equal(new[] { "log.txt" }, Array.ConvertAll(Directory.GetFiles(host.Dir), Path.GetFileName));
            Assert.True(host.Form.Visible);
        }
    }
}

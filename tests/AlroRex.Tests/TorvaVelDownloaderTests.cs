using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using AlroRex.Net;
using AlroRex.Settings;
using TorvaVel;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    // TorvaVel: where Downloader takes a payload from, and the proxy it builds from the settings.
    public sealed class TorvaVelDownloaderTests : IDisposable
    {
        private readonly string _root = Path.Combine(Path.GetTempPath(), "torvavel-" + Guid.NewGuid().ToString("N"));

        public TorvaVelDownloaderTests() => Directory.CreateDirectory(_root);

        public void Dispose() => Directory.Delete(_root, true);

        private CoreSettings Settings(bool deleteLocalContentFile = false) => new CoreSettings
        {
            UseLocalContentRepositoryAsPrimarySource = true,
            LocalContentRepository = Directory.CreateDirectory(Path.Combine(_root, "repository")).FullName,
            DeleteLocalContentFile = deleteLocalContentFile,
            TemporaryFolderLocation = Directory.CreateDirectory(Path.Combine(_root, "staging")).FullName,
        };

        private PayloadFile Payload(Uri source, string destination, bool cache = false, Guid fileId = default) => new PayloadFile
        {
            Title = "Product 1.0",
            Source = source,
            DestinationFile = new FileInfo(Path.Combine(_root, destination, "setup.msi")),
            CacheFile = cache,
            FileId = fileId,
        };

        private string WriteFile(string folder, string content)
        {
            var path = Path.Combine(Directory.CreateDirectory(Path.Combine(_root, folder)).FullName, "setup.msi");
            File.WriteAllText(path, content);
            return path;
        }

        [Fact]
        public void LocalRepository_IsSearchedFirst_AndCopiedOrMovedAsSet()
        {
            var inRepository = WriteFile("repository/vendor/product", "local payload");
            var unreachable = new Uri("https://downloads.example.invalid/setup.msi");

            using (var downloader = new Downloader(Settings()))
            {
                var result = downloader.DownloadPayloadFileToCache(Payload(unreachable, "copied"));
                Assert.True(result.IsSuccessful);
                Assert.Equal(DownloadResult.FileOrigin.Local, result.ContentSource);
                Assert.Equal("local payload", File.ReadAllText(Path.Combine(_root, "copied", "setup.msi")));
                Assert.True(File.Exists(inRepository));
            }

            using (var downloader = new Downloader(Settings(deleteLocalContentFile: true)))
            {
                Assert.True(downloader.DownloadPayloadFileToCache(Payload(unreachable, "moved")).IsSuccessful);
                Assert.True(File.Exists(Path.Combine(_root, "moved", "setup.msi")));
                Assert.False(File.Exists(inRepository));
            }
        }

        [Fact]
        public void LocalMiss_FallsBackToTheSource_AndACachedPayloadIsServedFromStaging()
        {
            var fileId = Guid.NewGuid();
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var source = new Uri($"http://localhost:{((IPEndPoint)listener.LocalEndpoint).Port}/setup.msi");
            listener.Stop();

            using (var downloader = new Downloader(Settings()))
            {
                using (var server = new HttpListener())
                {
                    server.Prefixes.Add(source.GetLeftPart(UriPartial.Authority) + "/");
                    server.Start();
                    server.BeginGetContext(ar =>
                    {
                        var context = server.EndGetContext(ar);
                        var body = Encoding.UTF8.GetBytes("online payload");
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }, null);

                    var first = downloader.DownloadPayloadFileToCache(Payload(source, "first", cache: true, fileId: fileId));
                    Assert.True(first.IsSuccessful);
                    Assert.Equal(DownloadResult.FileOrigin.Online, first.ContentSource);
                    Assert.Equal("online payload", File.ReadAllText(Path.Combine(_root, "first", "setup.msi")));
                }

                // The source is gone now: the cached copy still serves the same file id, into a folder not made yet;
                // nothing else does.
                var second = downloader.DownloadPayloadFileToCache(Payload(source, "second", cache: true, fileId: fileId));
                Assert.True(second.IsSuccessful);
                Assert.Equal("online payload", File.ReadAllText(Path.Combine(_root, "second", "setup.msi")));

                var missing = downloader.DownloadPayloadFileToCache(Payload(source, "third"));
                Assert.False(missing.IsSuccessful);
                Assert.Equal(DownloadResult.Causes.DownloadFailed, missing.Cause);
            }
        }

        // AlroRex's download queue: a job it can no longer queue is released as failed, not left waiting.
        [Fact]
        public void AJobAskedOfAStoppedDownloadManager_EndsFailed()
        {
            var manager = new DownloadManager(null, null, (IWebProxy)null, "agent", 1000);
            manager.Dispose();

            var job = manager.RetrieveFile(Payload(new Uri("http://localhost/setup.msi"), "stopped"));
            job.WaitForCompletion(TimeSpan.FromSeconds(5));
            Assert.False(job.Result.IsSuccessful);
        }

        [Fact]
        public void Proxy_FollowsTheProxyMethod()
        {
            var settings = Settings();
            settings.ProxyUrl = "proxy.example.invalid";
            settings.ProxyPort = 8080;
            settings.ProxyLogin = "user";
            settings.ProxyPassword = "secret";

            settings.ProxyMethod = ProxyMethods.NoProxy;
            using (var downloader = new Downloader(settings))
            {
                Assert.Null(downloader.Proxy);
            }

            settings.ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth;
            using (var downloader = new Downloader(settings))
            {
                var proxy = Assert.IsType<WebProxy>(downloader.Proxy);
                Assert.Equal(new Uri("http://proxy.example.invalid:8080/"), proxy.Address);
                Assert.Equal("user", ((NetworkCredential)proxy.Credentials).UserName);
            }

            settings.ProxyMethod = ProxyMethods.ExpliciteProxyWithoutAuth;
            using (var downloader = new Downloader(settings))
            {
                Assert.True(((WebProxy)downloader.Proxy).UseDefaultCredentials);
            }
        }
    }
}

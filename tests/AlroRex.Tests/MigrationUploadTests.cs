using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigMgr;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Resiliency;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using TordeNia.ConfigMgr;
using velveren.Logger;
using Xunit;

namespace AlroRex.Tests
{
    public class MigrationUploadTests
    {
        private sealed class TestLoggerFactory : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) =>
                new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        private sealed class RecordingStorage : IVelverenStorageUploadService
        {
            public readonly List<string> Uploaded = new List<string>();
            public bool Fail;
            private Task Record(string path) { if (Fail) throw new IOException("storage unavailable"); Uploaded.Add(path); return Task.CompletedTask; }
            public Task UploadMultiFile(TriggerMultiFileUploadEvent e, string zipFile, CancellationToken c) => Record(zipFile);
            public Task UploadSingleFile(TriggerSingleFileUploadEvent e, string filePath, CancellationToken c) => Record(filePath);
            public Task UploadAdditionalFile(TriggerAdditionalFileUploadEvent e, string filePath, CancellationToken c) => Record(filePath);
            public Task<bool> IsConnected(CancellationToken c) => Task.FromResult(true);
            public Task RefreshToken(CancellationToken c) => Task.CompletedTask;
            public void ClearToken() { }
            public void OnCloudConfigUpdated(CloudConfigDto cloudConfigDto) { }
            public void SetBaseUri(string baseUrl) { }
        }

        [Fact]
        public async Task Package_content_sync_follows_only_the_links_below_the_content_folder_and_fetches_each_file_there()
        {
            int port = IntuneAppInventoryTests.FreePort();
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://127.0.0.1:{port}/");
            listener.Start();
            // Answers as a distribution point's listing does: the content folder links up to its parent, whose listing links back down.
            _ = Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    var context = await listener.GetContextAsync();
                    string path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath);
                    // Files: an installer, a text file served as text/plain and an empty one.
                    string body = path.EndsWith(".INI") ? "[Packages]\r\nABC00001=\r\n" : path.EndsWith(".msi") ? "msi" : path.EndsWith(".txt") ? "notes" : path.EndsWith(".cfg") ? ""
                        : path == "/SMS_DP_SMSPKG$/" ? "<a href=\"/SMS_DP_SMSPKG$/ABC00001/\">ABC00001</a>"
                        : "<a href=\"/SMS_DP_SMSPKG$/\">[To Parent Directory]</a><a href=\"/SMS_DP_SMSPKG$/ABC00001/setup.msi\">setup.msi</a>"
                          + "<a href=\"/SMS_DP_SMSPKG$/ABC00001/readme.txt\">readme.txt</a><a href=\"/SMS_DP_SMSPKG$/ABC00001/empty.cfg\">empty.cfg</a>";
                    byte[] bytes = Encoding.UTF8.GetBytes(body);
                    context.Response.ContentType = path.EndsWith(".msi") || path.EndsWith(".cfg") ? "application/octet-stream" : path.EndsWith(".txt") ? "text/plain" : "text/html";
                    context.Response.ContentLength64 = bytes.Length;
                    if (context.Request.HttpMethod != "HEAD")
                        await context.Response.OutputStream.WriteAsync(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            });
            string destination = Path.Combine(Path.GetTempPath(), "dp-" + Guid.NewGuid().ToString("N"));
            try
            {
                var downloader = new ConfigMgrContentDownloader(new HttpClient(), new TestLoggerFactory());
                downloader.Configure(new DistributionPointSettings("127.0.0.1") { Port = port });
                var sync = downloader.SyncPackageAsync("ABC00001", destination);
                Assert.Same(sync, await Task.WhenAny(sync, Task.Delay(TimeSpan.FromSeconds(30))));
                await sync;
                Assert.Equal("msi", File.ReadAllText(Path.Combine(destination, "ABC00001", "setup.msi")));
                Assert.Equal("notes", File.ReadAllText(Path.Combine(destination, "ABC00001", "readme.txt")));
                Assert.True(File.Exists(Path.Combine(destination, "ABC00001", "empty.cfg")));
            }
            finally
            {
                listener.Stop();
                if (Directory.Exists(destination)) Directory.Delete(destination, true);
            }
        }

        [Fact]
        public async Task Updating_an_application_leaves_a_stored_one_whose_model_name_only_begins_with_its_own()
        {
            var db = new AppMigrationDbHelper(new TestLoggerFactory());
            string ten = "ScopeId_" + Guid.NewGuid().ToString("N") + "/Application_10", one = ten.Substring(0, ten.Length - 1);
            await db.AddApplicationAsync(new CMApplication { ModelName = ten, Id = new CMAppObjectId(ten + "/1"), Manufacturer = "Contoso" });
            await db.UpdateApplicationAsync(new CMApplication { ModelName = one, Id = new CMAppObjectId(one + "/1"), Manufacturer = "Fabrikam" });

            Assert.Equal("Contoso", (await db.GetApplicationAsync(ten)).Manufacturer);
        }

        [Fact]
        public async Task TheStoredContentOfTheDeploymentTypeIsUploadedAndFailuresAreRetriedUntilTheFinalAttempt()
        {
            var loggers = new TestLoggerFactory();
            var db = new AppMigrationDbHelper(loggers);
            string folder = Path.Combine(Path.GetTempPath(), "migration-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "setup.msi"), "msi");
            string modelName = "ScopeId_" + Guid.NewGuid().ToString("N") + "/Application_1";
            await db.AddApplicationAsync(new CMApplication
            {
                ModelName = modelName,
                Id = new CMAppObjectId(modelName + "/1"),
                DeploymentTypes = new List<CMDeploymentType>
                {
                    new CMDeploymentType
                    {
                        Id = new CMAppObjectId("ScopeId_1/DeploymentType_1/1"),
                        Installer = new Installer { Contents = new List<CMContent> { new CMContent { Location = folder, Files = new List<CMContentFile> { new CMContentFile { Name = "setup.msi" } } } } }
                    }
                }
            });
            var storage = new RecordingStorage();
            var service = new MigrationUploadService(db, storage, loggers);
            var upload = new TriggerSingleFileUploadEvent { ApplicationUniqueId = modelName, DeploymentTypeUniqueId = "ScopeId_1/DeploymentType_1" };

            Assert.Equal(InboxProcessOutcome.Completed, (await service.UploadSingleFileAsync(upload, false, CancellationToken.None)).Outcome);
            Assert.Equal(new[] { Path.Combine(folder, "setup.msi") }, storage.Uploaded);

            var unknown = new TriggerSingleFileUploadEvent { ApplicationUniqueId = modelName, DeploymentTypeUniqueId = "ScopeId_1/Other" };
            Assert.Equal(InboxProcessOutcome.PermanentFailure, (await service.UploadSingleFileAsync(unknown, false, CancellationToken.None)).Outcome);

            storage.Fail = true;
            Assert.Equal(InboxProcessOutcome.RetryableFailure, (await service.UploadSingleFileAsync(upload, false, CancellationToken.None)).Outcome);
            Assert.Equal(InboxProcessOutcome.PermanentFailure, (await service.UploadSingleFileAsync(upload, true, CancellationToken.None)).Outcome);
        }
    }
}

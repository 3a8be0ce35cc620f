using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using velveren.usage.common;
using Xunit;

public class UsageTests
{
    private static int FreePort()
    {
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    /// <summary>Answers each request on 127.0.0.1 with the next (status, body, header) and records what came in.</summary>
    private static (Uri url, List<(HttpListenerRequest request, string body)> seen, HttpListener listener) Serve(params (int status, string body, string retryAfter)[] answers)
    {
        int port = FreePort();
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        var seen = new List<(HttpListenerRequest, string)>();
        Task.Run(async () =>
        {
            foreach (var answer in answers)
            {
                var context = await listener.GetContextAsync();
                using (var reader = new StreamReader(context.Request.InputStream))
                {
                    seen.Add((context.Request, reader.ReadToEnd()));
                }
                context.Response.StatusCode = answer.status;
                if (answer.retryAfter != null)
                {
                    context.Response.AddHeader("Retry-After", answer.retryAfter);
                }
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(answer.body);
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        });
        return (new Uri($"http://127.0.0.1:{port}/api/usage"), seen, listener);
    }

    private static UsageOptions Options(Uri endpoint) => new UsageOptions
    {
        ProductId = 7, TelemetryKey = "key-1", CallerId = "{caller-1}", Version = "1.2.3", Endpoint = endpoint, CaptureRecordId = true,
    };

    [Fact]
    public async Task Registered_client_and_legacy_facade_post_the_report_to_the_configured_url()
    {
        var (url, seen, listener) = Serve((201, "{\"recordId\":\"r1\"}", null), (200, "{\"recordId\":\"r2\"}", null));
        using (listener)
        {
            var services = new ServiceCollection();
            services.AddVelverenUsage(7, "key-1", "{caller-1}", url, o => { o.Version = "1.2.3"; o.CaptureRecordId = true; o.DefaultHeaders["X-Trace"] = "t"; });
            using (var provider = services.BuildServiceProvider())
            {
                UsageResult result = await provider.GetRequiredService<IUsageClient>().SendAsync(new { Event = "sync_complete" });
                Assert.True(result.Success, result.ErrorMessage);
                Assert.Equal("r1", result.RecordId);

                var legacy = new VELVEREN.Usage.Common.UsageServiceClient(7, "caller-2", "1.0.0", new Dictionary<string, string> { ["X-VELVEREN-Telemetry-Key"] = "key-2" },
                    $"http://127.0.0.1:{url.Port}/api/usage/", provider.GetRequiredService<IHttpClientFactory>(), Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance);
                Assert.Equal("r2", (await legacy.SendUsageDetailedAsync(new[] { 1 })).RecordId);
            }
        }

        Assert.Equal("/api/usage", seen[0].request.Url.AbsolutePath);
        Assert.Equal("7", seen[0].request.Headers["pid"]);
        Assert.Equal("key-1", seen[0].request.Headers["X-VELVEREN-Telemetry-Key"]);
        Assert.Equal("t", seen[0].request.Headers["X-Trace"]);
        Assert.StartsWith("{\"pid\":7,\"v\":\"1.2.3\",\"ts\":\"", seen[0].body);
        Assert.EndsWith("\"cid\":\"{caller-1}\",\"data\":{\"Event\":\"sync_complete\"}}", seen[0].body);
        Assert.Equal("key-2", seen[1].request.Headers["X-VELVEREN-Telemetry-Key"]);
        Assert.EndsWith("\"cid\":\"caller-2\",\"data\":[1]}", seen[1].body);
    }

    [Fact]
    public async Task Answers_map_to_failure_reasons_and_EnsureSuccess_throws_the_matching_exception()
    {
        var (url, seen, listener) = Serve((429, "", "5"), (400, "{\"error\":\"Payload too deep\"}", null), (200, "<html/>", null), (200, "{}", null));
        using (listener)
        {
            var client = new UsageClient(Options(url), new DefaultFactory(), null);

            var limited = await client.SendAsync(1);
            Assert.Equal(UsageFailureReason.RateLimited, limited.Reason);
            Assert.True(limited.IsRetryable);
            Assert.Equal(TimeSpan.FromSeconds(5), limited.RetryAfter);
            Assert.Throws<UsageRateLimitedException>(() => limited.EnsureSuccess());

            var tooDeep = await client.SendAsync(1);
            Assert.Equal(UsageFailureReason.PayloadTooDeep, tooDeep.Reason);
            Assert.Throws<UsageReportRejectedException>(() => tooDeep.EnsureSuccess());

            Assert.Equal(UsageFailureReason.MisconfiguredServer, (await client.SendAsync(1)).Reason);
            Assert.Equal(UsageFailureReason.UnexpectedResponse, (await client.SendAsync(1)).Reason);
        }
    }

    [Fact]
    public async Task Oversized_or_deep_reports_are_refused_before_sending_and_repeated_transport_failures_go_offline()
    {
        var options = Options(new Uri($"http://127.0.0.1:{FreePort()}/api/usage"));
        options.MaxRequestBytes = 200;
        options.MaxPayloadDepth = 2;
        options.OfflineFailureThreshold = 2;
        var client = new UsageClient(options, new DefaultFactory(), null);

        Assert.Equal(UsageFailureReason.PayloadTooLarge, (await client.SendAsync(new string('x', 300))).Reason);
        Assert.Equal(UsageFailureReason.PayloadTooDeep, (await client.SendAsync(new[] { new[] { new[] { 1 } } })).Reason);

        Assert.Equal(UsageFailureReason.NetworkUnreachable, (await client.SendAsync(1)).Reason);
        Assert.Equal(UsageFailureReason.NetworkUnreachable, (await client.SendAsync(1)).Reason);
        var offline = await client.SendAsync(1);
        Assert.Equal(UsageFailureReason.Offline, offline.Reason);
        Assert.Null(offline.Exception);
        Assert.False(await client.TrySendAsync(1));
    }

    [Fact]
    public void Validation_refuses_bad_settings_at_registration()
    {
        Action<UsageOptions> valid = o => { o.ProductId = 7; o.TelemetryKey = " k "; o.CallerId = "c"; o.Version = "v1.2.3-beta.1"; o.Endpoint = new Uri("http://localhost:5000/api/usage"); };
        var options = new UsageOptions();
        valid(options);
        var validated = options.Validate();
        Assert.Equal("k", validated.TelemetryKey);
        Assert.Equal("7", validated.ProductIdHeaderValue);

        foreach (Action<UsageOptions> broken in new Action<UsageOptions>[]
        {
            o => o.TelemetryKey = "  ",
            o => o.CallerId = "has space",
            o => o.Version = "1.2",
            o => o.Endpoint = new Uri("http://telemetry.example.com/api/usage"),
            o => o.Endpoint = new Uri("http://[2001:db8::1]/api/usage"),
            o => o.Endpoint = new Uri("https://user:pw@telemetry.example.com/api/usage"),
            o => o.Timeout = TimeSpan.FromMinutes(2),
            o => o.DefaultHeaders["pid"] = "8",
        })
        {
            Assert.Throws<UsageConfigurationException>(() => new ServiceCollection().AddVelverenUsage(o => { valid(o); broken(o); }));
        }
    }

    private sealed class DefaultFactory : IHttpClientFactory
    {
        public HttpClient CreateClient(string name) => new HttpClient();
    }
}

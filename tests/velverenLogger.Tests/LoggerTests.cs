using System;
using System.IO;
using System.Linq;
using System.Threading;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using velveren.Logger;
using velveren.Logger.Extensions;
using Xunit;

public class LoggerTests
{
    private static string NewTempDir() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;

    private static void LogThroughDi(string dir, bool split, Action<ILogger> log)
    {
        var services = new ServiceCollection();
        services.AddLogging(b => b.AddVelverenLogger());
        services.Configure<VelverenLoggerConfiguration>(c => { c.LogPath = dir; c.SplitLogByService = split; });
        using (var provider = services.BuildServiceProvider())
        {
            log(provider.GetRequiredService<ILoggerFactory>().CreateLogger("Sync/Job"));
        }
    }

    [Fact]
    public void Provider_registered_by_AddVelverenLogger_writes_cmtrace_lines_to_the_log_file()
    {
        string dir = NewTempDir();
        LogThroughDi(dir, false, logger =>
        {
            using (logger.BeginCorrelationScope("42"))
            {
                logger.LogWarning("Hello {Name}", "World");
            }
            logger.LogDebug("below the minimum severity");
        });

        string text = File.ReadAllText(Path.Combine(dir, "Logs", "RallaTix.log"));
        Assert.Contains("<![LOG[Hello World]LOG]!>", text);
        Assert.Contains("component=\"Sync_Job", text);
        Assert.Contains("context=\"CorrelationId=42\" type=\"2\"", text);
        Assert.DoesNotContain("below the minimum", text);
    }

    [Fact]
    public void Split_logs_go_per_service_and_only_errors_reach_the_base_log()
    {
        string dir = NewTempDir();
        LogThroughDi(dir, true, logger =>
        {
            logger.LogInformation("info line");
            logger.LogError(new InvalidOperationException("outer", new IOException("disk full")), "copy");
        });

        string service = File.ReadAllText(Path.Combine(dir, "Logs", "RallaTix-Sync_Job.log"));
        string baseLog = File.ReadAllText(Path.Combine(dir, "Logs", "RallaTix.log"));
        Assert.Contains("info line", service);
        Assert.Contains("An exception occurred copy. Exception: disk full.", service);
        Assert.DoesNotContain("info line", baseLog);
        Assert.Contains("Exception: disk full.", baseLog);
    }

    [Fact]
    public void Sink_rotates_a_file_over_its_size_cap_and_keeps_writing_to_a_new_one()
    {
        string path = Path.Combine(NewTempDir(), "Rot.log");
        VelverenLogFileSink.Enqueue(path, new string('a', 200), 100, 5);
        SpinWait.SpinUntil(() => File.Exists(path) && new FileInfo(path).Length > 0, 5000);
        VelverenLogFileSink.Enqueue(path, "second", 100, 5);
        VelverenLogFileSink.Flush();

        var rotated = Directory.GetFiles(Path.GetDirectoryName(path), "Rot-*.log");
        Assert.Single(rotated);
        Assert.StartsWith("aaaa", File.ReadAllText(rotated[0]));
        Assert.Equal("second", File.ReadAllText(path).Trim());
    }

    [Fact]
    public void Formatter_reports_aggregate_leaves_base_exceptions_and_levels()
    {
        var formatter = new VelverenLoggerFormatter();
        var aggregate = new AggregateException("many", new AggregateException(new ArgumentException("bad arg")), new IOException("io"));

        string file = formatter.FormatMessage("job", aggregate, "Svc", "http://kb/1", LogLevel.Critical);
        Assert.Contains("An exception occurred job. Exception: many", file);
        Assert.Contains("---> bad arg [System.ArgumentException] HResult: ", file);
        Assert.Contains("---> io [System.IO.IOException]", file);
        Assert.Contains(". Please see kb: http://kb/1", file);
        Assert.Contains("type=\"3\"", file);

        string console = formatter.FormatConsoleMessage("job", new Exception("outer", new TimeoutException("late")), "Svc", "", LogLevel.Warning,
            new[] { new System.Collections.Generic.KeyValuePair<string, string>("Job", "7") });
        Assert.EndsWith("WRN] Svc: job Exception: late [System.TimeoutException] (Job=7)", console);
        Assert.Equal("msg Exception: late. ", formatter.FormatEventLogMessage("msg", new Exception("x", new Exception("late")), "Svc"));
    }

    [Fact]
    public void Message_template_fills_holes_by_position_with_formats_prefixes_and_escapes()
    {
        var template = new VelverenMessageTemplate("{{x}} {Count:N0} {@Items} {$Obj} {@Point} {Missing:D2} {open");
        Assert.Equal("{x} 1,234 [1, 2] Obj { Y: 2 } {Missing:D2} {open",
            template.Render(1234, new[] { 1, 2 }, "Obj", new { Y = 2 }));
        Assert.Equal(new[] { "Count", "Items", "Obj", "Point", "Missing" }, template.CaptureProperties(1, 2, 3, 4, 5, 6).Select(p => p.Key));
    }

    [Fact]
    public void Mutex_lock_is_reentrant_on_one_thread_and_excludes_other_threads()
    {
        string path = Path.Combine(NewTempDir(), "lock.log");
        Assert.Throws<ArgumentNullException>(() => VelverenMutexLockProvider.ExecuteWithLock("", () => { }));

        var order = new System.Collections.Concurrent.ConcurrentQueue<string>();
        var held = new ManualResetEventSlim();
        var other = new Thread(() => { held.Wait(); VelverenMutexLockProvider.ExecuteWithLock(path, () => order.Enqueue("other")); });
        other.Start();
        VelverenMutexLockProvider.ExecuteWithLock(path, () =>
        {
            VelverenMutexLockProvider.ExecuteWithLock(path, () => order.Enqueue("nested"));
            held.Set();
            Thread.Sleep(300);
            order.Enqueue("first");
        });
        other.Join();
        Assert.Equal(new[] { "nested", "first", "other" }, order);
    }
}

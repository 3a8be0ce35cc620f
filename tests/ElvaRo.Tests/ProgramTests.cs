using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace ElvaRo.Tests
{
    public class ProgramTests
    {
        private const string Ifeo = @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Image File Execution Options\";

        // A script that stands in for the original application and writes the arguments it got, one per line.
        private static string WriteScript()
        {
            var script = Path.Combine(Path.GetTempPath(), "elvaro-" + Guid.NewGuid().ToString("N") + ".sh");
            File.WriteAllText(script, "#!/bin/sh\nprintf '%s\\n' \"$@\" > \"$0.tmp\" && mv \"$0.tmp\" \"$0.out\"\n");
            Process.Start("chmod", "+x " + script).WaitForExit();
            using (var key = Registry.LocalMachine.CreateSubKey(Ifeo + Path.GetFileName(script)))
                key.SetValue("Debugger", "ElvaRo.exe");
            return script;
        }

        private static bool HookExists(string script)
        {
            using (var key = Registry.LocalMachine.OpenSubKey(Ifeo + Path.GetFileName(script)))
                return key != null;
        }

        [Fact]
        public void SystemAccountRemovesHookAndRelaunchesWithQuotedArgs()
        {
            // Under Mono, root is the SYSTEM account.
            var script = WriteScript();
            Program.Main(["/STOPPROCESS", "/ApplicationName=Sample App", "/OriginalExe=" + script, @"c:\my docs\a.pdf", "second"]);

            for (int i = 0; i < 100 && !File.Exists(script + ".out"); i++)
                Thread.Sleep(100);
            Assert.Equal([@"c:\my docs\a.pdf", "second"], File.ReadAllLines(script + ".out"));
            Assert.False(HookExists(script));
        }

        [Fact]
        public void OtherFirstArgumentLeavesHookInPlace()
        {
            var script = WriteScript();
            Program.Main(["/other", "/ApplicationName=Sample App", "/OriginalExe=" + script]);
            Assert.True(HookExists(script));
            Registry.LocalMachine.DeleteSubKey(Ifeo + Path.GetFileName(script));
        }

        [Fact]
        public void BlockingMessageShowsWindowWithApplicationName()
        {
            FrmMain shown = null;
            EventHandler close = (s, e) =>
            {
                if (Application.OpenForms.Count == 0)
                    return;
                shown = (FrmMain)Application.OpenForms[0];
                shown.Close();
            };
            Application.Idle += close;
            try
            {
                typeof(Program).GetMethod("DisplayBlockingMessage", BindingFlags.NonPublic | BindingFlags.Static)
                    .Invoke(null, [new[] { "/stopprocess", "/ApplicationName=Sample App", "/OriginalExe=a.exe" }]);
            }
            finally { Application.Idle -= close; }
            Assert.Equal("Sample App", shown.ApplicationName);
        }
    }
}

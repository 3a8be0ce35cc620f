// Stand-in written for this project for WMI (System.Management), which Mono does not implement; not the
// vendor's code. The root\cimv2 hardware classes that the project queries, read from this (Linux) machine:
// Win32_ComputerSystemProduct.UUID and Win32_BaseBoard.SerialNumber from the firmware tables in
// /sys/class/dmi/id, Win32_Processor.ProcessorId from /proc/cpuinfo in the Windows form (CPUID leaf 1: the
// EDX feature bits, then the EAX signature, as 16 hex digits). A value that can't be read is empty.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace System.Management
{
    internal static class LocalMachine
    {
        // Linux names of the CPUID leaf 1 EDX feature bits, by bit number.
        private static readonly string[] EdxFlags =
        {
            "fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", null, "sep", "mtrr", "pge", "mca", "cmov",
            "pat", "pse36", "pn", "clflush", null, "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss", "ht", "tm", "ia64", "pbe"
        };

        private static readonly Dictionary<string, Func<IEnumerable<Dictionary<string, object>>>> Classes =
            new Dictionary<string, Func<IEnumerable<Dictionary<string, object>>>>(StringComparer.OrdinalIgnoreCase)
            {
                ["Win32_ComputerSystemProduct"] = () => new[] { Instance("UUID", ReadDmi("product_uuid").ToUpperInvariant()) },
                ["Win32_BaseBoard"] = () => new[] { Instance("SerialNumber", ReadDmi("board_serial")) },
                ["Win32_Processor"] = () => Processors().Select(p => Instance("ProcessorId", ProcessorId(p)))
            };

        internal static bool Serves(string className) => Classes.ContainsKey(className);

        internal static IEnumerable<Dictionary<string, object>> Instances(string className) => Classes[className]();

        private static Dictionary<string, object> Instance(string property, string value)
        {
            return new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase) { [property] = value };
        }

        private static string ReadDmi(string name)
        {
            try
            {
                return File.ReadAllText(Path.Combine("/sys/class/dmi/id", name)).Trim();
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return "";
            }
        }

        /// <summary>The first /proc/cpuinfo entry of each physical processor, as name/value pairs.</summary>
        private static IEnumerable<Dictionary<string, string>> Processors()
        {
            string text;
            try
            {
                text = File.ReadAllText("/proc/cpuinfo");
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                yield break;
            }

            var seen = new HashSet<string>();
            foreach (string block in text.Split(new[] { "\n\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                var entry = new Dictionary<string, string>();
                foreach (string line in block.Split('\n'))
                {
                    int colon = line.IndexOf(':');
                    if (colon > 0)
                        entry[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                }

                if (entry.Count > 0 && seen.Add(entry.TryGetValue("physical id", out string id) ? id : ""))
                    yield return entry;
            }
        }

        private static string ProcessorId(Dictionary<string, string> cpu)
        {
            if (!cpu.TryGetValue("cpu family", out string f) || !int.TryParse(f, out int family) ||
                !cpu.TryGetValue("model", out string m) || !int.TryParse(m, out int model) ||
                !cpu.TryGetValue("stepping", out string s) || !int.TryParse(s, out int stepping))
                return "";

            uint eax = (uint)(stepping & 0xF) | (uint)(model & 0xF) << 4 | (uint)Math.Min(family, 0xF) << 8 |
                       (uint)(model >> 4 & 0xF) << 16 | (uint)Math.Max(family - 0xF, 0) << 20;
            var flags = new HashSet<string>((cpu.TryGetValue("flags", out string list) ? list : "").Split(' '));
            uint edx = 0;
            for (int bit = 0; bit < EdxFlags.Length; bit++)
            {
                if (EdxFlags[bit] != null && flags.Contains(EdxFlags[bit]))
                    edx |= 1u << bit;
            }

            return edx.ToString("X8") + eax.ToString("X8");
        }
    }
}

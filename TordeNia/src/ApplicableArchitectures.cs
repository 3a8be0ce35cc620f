/*
 * Holds an application's architecture and OS requirements as flag enums and turns them into lists
 * or single inferred values. SupportedArchitectures drives the Supports and IsUnspecified flags.
 * GetApplicableArchitectures falls back to DefinedApplicableArchitectures and then
 * RequirementArchitecture when SupportedArchitectures is None. The static Infer methods map free
 * text or a SQL search target to one architecture. The enum value arrays are read once into static
 * fields, and the splitting methods reuse them.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

#pragma warning disable CS1591

namespace TordeNia
{
  public class ApplicableArchitectures : Model<ApplicableArchitectures>
  {
    /// <summary>
    /// Enum.GetValues returns values sorted by unsigned magnitude, so split lists come out in that
    /// order.
    /// </summary>
    private static readonly ApplicationRequirementArchitecture[] _allArchitectures = (ApplicationRequirementArchitecture[]) Enum.GetValues(typeof (ApplicationRequirementArchitecture));
    private static readonly OSRequirement[] _allOSRequirements = (OSRequirement[]) Enum.GetValues(typeof (OSRequirement));

    public bool HasNoArchitecture => this.SupportedArchitectures == ApplicationRequirementArchitecture.None;

    public bool IsUnspecified => this.SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.Unspecified);

    public OSRequirement OSRequirement { get; set; }

    public ApplicationRequirementArchitecture RequirementArchitecture { get; set; }

    public bool RequiresServerOS => this.OSRequirement.HasFlag(PelbeFen.Enums.OSRequirement.Servers);

    public bool RequiresWorkstationOS => this.OSRequirement.HasFlag(PelbeFen.Enums.OSRequirement.Workstations);

    public ApplicationRequirementArchitecture SupportedArchitectures { get; set; }

    public ApplicationRequirementArchitecture DefinedApplicableArchitectures { get; set; }

    public bool SupportsARM64 => this.SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.ARM64);

    public bool SupportsBoth => this.SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.Both);

    public bool SupportsX64 => this.SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.x64);

    public bool SupportsX86 => this.SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.x86);

    /// <summary>
    /// Only SupportedArchitectures and OSRequirement are consulted, and SupportsBoth and
    /// IsUnspecified are not, so a value set only in RequirementArchitecture or
    /// DefinedApplicableArchitectures reads as not configured.
    /// </summary>
    public bool IsConfigured() => this.SupportsX86 || this.SupportsX64 || this.SupportsARM64 || this.RequiresServerOS || this.RequiresWorkstationOS;

    public static ApplicationRequirementArchitecture InferArchitectureFromString(string text, bool isDetection = false)
    {
      // Null and empty text both give Unspecified.
      if (string.IsNullOrEmpty(text))
        return ApplicationRequirementArchitecture.Unspecified;
      // Lowering with the invariant culture keeps the matching independent of the current culture.
      string lower = text.ToLower(CultureInfo.InvariantCulture);
      // The checks run in the order ARM64, x64, x86, and the first match wins. For example, "setup
      // x86 and x64" gives x64, and "arm64" gives ARM64 even if the text also contains "x64".
      if (lower.Contains("arm64") || lower.Contains("arm 64") || lower.Contains("arm-64"))
        return ApplicationRequirementArchitecture.ARM64;
      // The && binds tighter than ||, so isDetection suppresses only the "x%4" match and the other
      // 64-bit patterns still apply. For example, "app_x%4.msi" gives x64 normally, but with
      // isDetection true it falls through and gives Unspecified unless an x86 pattern is present.
      if (lower.Contains("x64") || lower.Contains("x%4") && !isDetection || lower.Contains("64bit") || lower.Contains("64 bit") || lower.Contains("64-bit"))
        return ApplicationRequirementArchitecture.x64;
      return lower.Contains("x86") || lower.Contains("32bit") || lower.Contains("32 bit") || lower.Contains("32-bit") ? ApplicationRequirementArchitecture.x86 : ApplicationRequirementArchitecture.Unspecified;
    }

    /// <summary>
    /// Precedence: SupportedArchitectures, else DefinedApplicableArchitectures unless it is None or
    /// Unspecified, else RequirementArchitecture unless it is None or Unspecified, else an empty list.
    /// </summary>
    public System.Collections.Generic.List<ApplicationRequirementArchitecture> GetApplicableArchitectures()
    {
      // Any non-None SupportedArchitectures wins over both fallbacks. With SupportedArchitectures
      // None and DefinedApplicableArchitectures holding x86 and x64, the result is the two single
      // values, in GetValues order.
      if (SupportedArchitectures == ApplicationRequirementArchitecture.None &&
          DefinedApplicableArchitectures != ApplicationRequirementArchitecture.None &&
          DefinedApplicableArchitectures != ApplicationRequirementArchitecture.Unspecified)
      {
        return SplitArchitectures(DefinedApplicableArchitectures);
      }

      // RequirementArchitecture is returned as one item without splitting, so it may hold several
      // flags. Unspecified counts as unset, as it does for the defined architectures.
      if (SupportedArchitectures == ApplicationRequirementArchitecture.None &&
          RequirementArchitecture != ApplicationRequirementArchitecture.None &&
          RequirementArchitecture != ApplicationRequirementArchitecture.Unspecified)
      {
        return new System.Collections.Generic.List<ApplicationRequirementArchitecture>
        {
          RequirementArchitecture
        };
      }

      // This is reached only when all three sources are None or Unspecified, so callers get an
      // empty list rather than null.
      if (SupportedArchitectures == ApplicationRequirementArchitecture.None)
      {
        return new System.Collections.Generic.List<ApplicationRequirementArchitecture>();
      }

      return SplitArchitectures(SupportedArchitectures);
    }

    private static System.Collections.Generic.List<ApplicationRequirementArchitecture> SplitArchitectures(ApplicationRequirementArchitecture flags)
    {
      var results = new System.Collections.Generic.List<ApplicationRequirementArchitecture>();
      foreach (ApplicationRequirementArchitecture arch in _allArchitectures)
      {
        // None and Both never appear in the result, even when the flags contain them.
        if (arch == ApplicationRequirementArchitecture.None ||
            arch == ApplicationRequirementArchitecture.Both)
        {
          continue;
        }

        if (flags.HasFlag(arch))
        {
          results.Add(arch);
        }
      }
      return results;
    }

    public System.Collections.Generic.List<OSRequirement> GetOSRequirements()
    {
      // None returns a new empty list without scanning the enum values.
      if (OSRequirement == OSRequirement.None)
      {
        return new System.Collections.Generic.List<OSRequirement>();
      }

      var results = new System.Collections.Generic.List<OSRequirement>();
      foreach (var arch in _allOSRequirements)
      {
        // None is never added, so the result holds only the set requirement values, in GetValues
        // order.
        if (arch != OSRequirement.None &&
            OSRequirement.HasFlag(arch))
        {
          results.Add(arch);
        }
      }
      return results;
    }

    public static ApplicationRequirementArchitecture InferArchitectureFromSQLSearchTarget(ScriptRunnerEnums.SQLSearchTargets sqlSearchTarget)
    {
      // Any other target, including values not listed here, gives Unspecified.
      switch (sqlSearchTarget)
      {
        case ScriptRunnerEnums.SQLSearchTargets.Target64Bit:
          return ApplicationRequirementArchitecture.x64;
        case ScriptRunnerEnums.SQLSearchTargets.Target32Bit:
          return ApplicationRequirementArchitecture.x86;
        default:
          return ApplicationRequirementArchitecture.Unspecified;
      }
    }
  }
}
#pragma warning restore

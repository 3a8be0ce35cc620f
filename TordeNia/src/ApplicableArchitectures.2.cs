/*
 * Holds a product's architecture and OS requirements as flag enums and turns them into explicit
 * lists or yes/no answers. Three architecture properties feed GetApplicableArchitectures in a
 * fixed precedence. SplitArchitectures and GetOSRequirements expand flags by testing every value
 * of their enum. Two static helpers infer one architecture from free text or from a registry
 * search target.
 */
using evlaDex.Shared;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace TordeNia
{
	public class ApplicableArchitectures : Model<ApplicableArchitectures>
	{
		/// <summary>
		/// Cached once, so a split does not query the enum on every call. The order Enum.GetValues
		/// returns sets the order of the resulting lists.
		/// </summary>
		private static readonly ApplicationRequirementArchitecture[] _allArchitectures = (ApplicationRequirementArchitecture[])Enum.GetValues(typeof(ApplicationRequirementArchitecture));

		private static readonly OSRequirement[] _allOSRequirements = (OSRequirement[])Enum.GetValues(typeof(OSRequirement));

		public bool HasNoArchitecture => SupportedArchitectures == ApplicationRequirementArchitecture.None;

		public bool IsUnspecified => SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.Unknown);

		public OSRequirement OSRequirement
		{
			get;
			set;
		}

		public ApplicationRequirementArchitecture RequirementArchitecture
		{
			get;
			set;
		}

		public bool RequiresServerOS => OSRequirement.HasFlag(OSRequirement.Server);

		public bool RequiresWorkstationOS => OSRequirement.HasFlag(OSRequirement.Workstation);

		public ApplicationRequirementArchitecture SupportedArchitectures
		{
			get;
			set;
		}

		public ApplicationRequirementArchitecture DefinedApplicableArchitectures
		{
			get;
			set;
		}

		public bool SupportsARM64 => SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.ARM64);

		public bool SupportsBoth => SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.Both);

		public bool SupportsX64 => SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.x64);

		public bool SupportsX86 => SupportedArchitectures.HasFlag(ApplicationRequirementArchitecture.x86);

		public bool IsConfigured()
		{
			// True when any of x86, x64, ARM64, server OS or workstation OS is set; the nested
			// form is just that single OR.
			if (!SupportsX86 && !SupportsX64 && !SupportsARM64 && !RequiresServerOS)
			{
				return RequiresWorkstationOS;
			}
			return true;
		}

		public static ApplicationRequirementArchitecture InferArchitectureFromString(string text, bool isDetection = false)
		{
			if (string.IsNullOrEmpty(text))
			{
				return ApplicationRequirementArchitecture.Unknown;
			}
			// Lower-casing with the invariant culture makes every match case-insensitive whatever
			// the machine's locale.
			string text2 = text.ToLower(CultureInfo.InvariantCulture);
			// ARM64 is tested first because text such as "arm 64-bit" also contains "64-bit" and
			// would otherwise be read as x64.
			if (text2.Contains("arm64") || text2.Contains("arm 64") || text2.Contains("arm-64"))
			{
				return ApplicationRequirementArchitecture.ARM64;
			}
			// x64 is tested before x86, so text naming both, like "x86 and x64", yields x64. The
			// "x%4" pattern counts only when isDetection is false.
			if (text2.Contains("x64") || (text2.Contains("x%4") && !isDetection) || text2.Contains("64bit") || text2.Contains("64 bit") || text2.Contains("64-bit"))
			{
				return ApplicationRequirementArchitecture.x64;
			}
			if (text2.Contains("x86") || text2.Contains("32bit") || text2.Contains("32 bit") || text2.Contains("32-bit"))
			{
				return ApplicationRequirementArchitecture.x86;
			}
			return ApplicationRequirementArchitecture.Unknown;
		}

		/// <summary>
		/// When SupportedArchitectures is None, the order is: DefinedApplicableArchitectures split
		/// into parts if it is neither None nor Unknown; else RequirementArchitecture as one
		/// unsplit element; else an empty list. Any other SupportedArchitectures value is split
		/// into its parts.
		/// </summary>
		public List<ApplicationRequirementArchitecture> GetApplicableArchitectures()
		{
			if (SupportedArchitectures == ApplicationRequirementArchitecture.None && DefinedApplicableArchitectures != ApplicationRequirementArchitecture.None && DefinedApplicableArchitectures != ApplicationRequirementArchitecture.Unknown)
			{
				return SplitArchitectures(DefinedApplicableArchitectures);
			}
			if (SupportedArchitectures == ApplicationRequirementArchitecture.None && RequirementArchitecture != ApplicationRequirementArchitecture.None)
			{
				return new List<ApplicationRequirementArchitecture> { RequirementArchitecture };
			}
			if (SupportedArchitectures == ApplicationRequirementArchitecture.None)
			{
				return new List<ApplicationRequirementArchitecture>();
			}
			return SplitArchitectures(SupportedArchitectures);
		}

		private static List<ApplicationRequirementArchitecture> SplitArchitectures(ApplicationRequirementArchitecture flags)
		{
			List<ApplicationRequirementArchitecture> list = new List<ApplicationRequirementArchitecture>();
			ApplicationRequirementArchitecture[] allArchitectures = _allArchitectures;
			foreach (ApplicationRequirementArchitecture applicationRequirementArchitecture in allArchitectures)
			{
				// None is skipped because HasFlag(None) is true for every value, and Both is
				// skipped so it never appears in the result. Unknown is kept and is listed if set.
				switch (applicationRequirementArchitecture)
				{
				case ApplicationRequirementArchitecture.None:
				case ApplicationRequirementArchitecture.Both:
					continue;
				}
				if (flags.HasFlag(applicationRequirementArchitecture))
				{
					list.Add(applicationRequirementArchitecture);
				}
			}
			return list;
		}

		public List<OSRequirement> GetOSRequirements()
		{
			// None returns an empty list at once. Otherwise each value except None whose bits are
			// all set is listed; None is excluded because HasFlag(None) is always true.
			if (OSRequirement == OSRequirement.None)
			{
				return new List<OSRequirement>();
			}
			List<OSRequirement> list = new List<OSRequirement>();
			OSRequirement[] allOSRequirements = _allOSRequirements;
			foreach (OSRequirement oSRequirement in allOSRequirements)
			{
				if (oSRequirement != OSRequirement.None && OSRequirement.HasFlag(oSRequirement))
				{
					list.Add(oSRequirement);
				}
			}
			return list;
		}

		/// <summary>
		/// HKLM64 maps to x64 and HKLM32 to x86; every other search target yields Unknown.
		/// </summary>
		public static ApplicationRequirementArchitecture InferArchitectureFromSQLSearchTarget(ScriptRunnerEnums.SQLSearchTargets sqlSearchTarget)
		{
			if (sqlSearchTarget == ScriptRunnerEnums.SQLSearchTargets.HKLM64)
			{
				return ApplicationRequirementArchitecture.x64;
			}
			if (sqlSearchTarget == ScriptRunnerEnums.SQLSearchTargets.HKLM32)
			{
				return ApplicationRequirementArchitecture.x86;
			}
			return ApplicationRequirementArchitecture.Unknown;
		}
	}
}

/*
 * Models an Intune assignment filter exchanged with Microsoft Graph, holding a description, rule
 * text, creation time, platform and management type. Each setter returns early on an equal value
 * and otherwise raises PropertyChanged through the base class. The nested enums carry
 * StringEnumConverter, so JSON holds member names such as windows10AndLater instead of numbers.
 */
using System;
using System.ComponentModel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace TordeNia.Intune
{
	public class AzureFilterObject : AzureDirectoryObject
	{
		private string _description = string.Empty;
		private string _rule = string.Empty;
		/// <summary>
		/// Reads as DateTime.MinValue until assigned.
		/// </summary>
		private DateTime _createdDateTime;
		/// <summary>
		/// Nullable, so an absent platform stays null instead of defaulting to android, the zero
		/// member.
		/// </summary>
		private DevicePlatformType? _platform;
		/// <summary>
		/// Nullable for the same reason; without it an unset value would read as devices, the zero
		/// member.
		/// </summary>
		private AssignmentFilterManagementType? _assignmentFilterManagementType;

		/// <summary>
		/// Starts as the Graph type name of an assignment filter.
		/// </summary>
		[JsonProperty("@odata.type")]
		public string odataType { set; get; } = "#microsoft.graph.deviceAndAppManagementAssignmentFilter";

		public DateTime createdDateTime
		{
			get => _createdDateTime;
			set
			{
				// An equal assignment, for example deserialization writing the current value
				// again, returns before any event fires.
				if (_createdDateTime == value)
				{
					return;
				}

				_createdDateTime = value;
				OnNotifyPropertyChanged();
			}
		}

		public string description
		{
			get => _description;
			set
			{
				if (_description == value)
				{
					return;
				}

				_description = value;
				OnNotifyPropertyChanged();
			}
		}

		public DevicePlatformType? platform
		{
			get => _platform;
			set
			{
				// Lifted nullable comparison treats two nulls as equal, so clearing an
				// already-null platform raises nothing.
				if (_platform == value)
				{
					return;
				}

				_platform = value;
				OnNotifyPropertyChanged();
			}
		}

		public string rule
		{
			get => _rule;
			set
			{
				if (_rule == value)
				{
					return;
				}

				_rule = value;
				OnNotifyPropertyChanged();
			}
		}

		public AssignmentFilterManagementType? assignmentFilterManagementType
		{
			get => _assignmentFilterManagementType;
			set
			{
				if (_assignmentFilterManagementType == value)
				{
					return;
				}

				_assignmentFilterManagementType = value;
				OnNotifyPropertyChanged();
			}
		}

		/// <summary>
		/// Numbers are explicit and jump after linux 22 to blackberry 100, then to unknown 255 and
		/// cloudPC 257. Casting an int with no member, such as 50, gives an unnamed value, which
		/// StringEnumConverter writes as a number.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum DeviceType
		{
			/// <summary>
			/// Description texts are labels only; the JSON carries the member name, such as
			/// windowsRT, and not the description.
			/// </summary>
			[Description("Desktop")]
			desktop = 0,
			[Description("WindowsRT")]
			windowsRT = 1,
			[Description("WinMO6")]
			winMO6 = 2,
			[Description("Nokia")]
			nokia = 3,
			[Description("Windows phone")]
			windowsPhone = 4,
			[Description("Mac")]
			mac = 5,
			[Description("WinCE")]
			winCE = 6,
			[Description("WinEmbedded")]
			winEmbedded = 7,
			[Description("iPhone")]
			iPhone = 8,
			[Description("iPad")]
			iPad = 9,
			[Description("iPodTouch")]
			iPod = 10,
			[Description("Android")]
			android = 11,
			[Description("iSocConsumer")]
			iSocConsumer = 12,
			[Description("Unix")]
			unix = 13,
			[Description("Mac OS X client using built in MDM agent")]
			macMDM = 14,
			[Description("Representing the fancy Windows 10 goggles")]
			holoLens = 15,
			[Description("Surface HUB device")]
			surfaceHub = 16,
			[Description("Android for work device")]
			androidForWork = 17,
			[Description("Android enterprise device")]
			androidEnterprise = 18,
			[Description("Windows 10x device")]
			windows10x = 19,
			[Description("Android non Google managed device")]
			androidnGMS = 20,
			[Description("ChromeOS device")]
			chromeOS = 21,
			[Description("Linux device")]
			linux = 22,
			[Description("Blackberry")]
			blackberry = 100,
			[Description("Palm")]
			palm = 101,
			[Description("Represents that the device type is unknown")]
			unknown = 255,
			[Description("Cloud PC device")]
			cloudPC = 257
		}

		/// <summary>
		/// Values are powers of two or sums of them: easMdm 3 is eas 1 plus mdm 2,
		/// configurationManagerClientMdmEas 11 is 8 plus 2 plus 1, and microsoft365ManagedMdm 258
		/// is 256 plus 2. The enum has no Flags attribute, so unnamed combinations are not split
		/// into parts.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum ManagementAgent
		{
			[Description("The device is managed by Exchange server.")]
			eas = 1,
			[Description("The device is managed by Intune MDM.")]
			mdm = 2,
			[Description("The device is managed by both Exchange server and Intune MDM.")]
			easMdm = 3,
			[Description("Intune client managed.")]
			intuneClient = 4,
			[Description("The device is EAS and Intune client dual managed.")]
			easIntuneClient = 5,
			[Description("The device is managed by Configuration Manager.")]
			configurationManagerClient = 8,
			[Description("The device is managed by Configuration Manager and MDM.")]
			configurationManagerClientMdm = 10,
			[Description("The device is managed by Configuration Manager, MDM and Eas.")]
			configurationManagerClientMdmEas = 11,
			[Description("Unknown management agent type.")]
			unknown = 16,
			[Description("The device attributes are fetched from Jamf.")]
			jamf = 32,
			[Description("The device is managed by Google's CloudDPC.")]
			googleCloudDevicePolicyController = 64,
			[Description("This device is managed by Microsoft 365 through Intune.")]
			microsoft365ManagedMdm = 258,
			[Description("The device is managed by Windows Defender.")]
			msSense = 1024,
			[Description("This device is managed by Intune's MDM for AOSP (Android Open Source Project) devices")]
			intuneAosp = 2048
		}

		/// <summary>
		/// Implicitly numbered from 0 in declaration order.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum OperatingSystem
		{
			Android,
			macOS,
			Windows
		}
		/// <summary>
		/// Implicit values run 0 to 2.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum AssignmentFilterManagementType
		{
			devices,
			apps,
			unknownFutureValue
		}

		/// <summary>
		/// Implicitly numbered 0 through 13. Inserting a member shifts the numbers of those after
		/// it, though JSON uses the names.
		/// </summary>
		[JsonConverter(typeof(StringEnumConverter))]
		public enum DevicePlatformType
		{
			android,
			androidForWork,
			iOS,
			macOS,
			windowsPhone81,
			windows81AndLater,
			windows10AndLater,
			androidWorkProfile,
			unknown,
			androidAOSP,
			androidMobileApplicationManagement,
			iOSMobileApplicationManagement,
			windowsMobileApplicationManagement,
			unknownFutureValue
		}
	}
}

/*
 * Models a Graph group whose creation time and description raise change notifications, and which
 * classifies itself from its mail and security flags plus groupTypes. Each new instance gets a
 * random mailNickname, which deserialization or callers may overwrite.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
	public class AzureGroup : AzureDirectoryObject, INotifyPropertyChanged
	{
		private DateTime _createdDateTime;
		private string _description = string.Empty;

		public AzureGroup()
		{
			// Takes the first ten characters of a new GUID string, for example 3f2504e0-4 from
			// 3f2504e0-4f89-..., hyphen included.
			mailNickname = GetRandomNickname();
		}

		[JsonProperty(PropertyName = "@odata.type")]
		public string odataType { get; set; } = "#microsoft.graph.group";

		public DateTime createdDateTime
		{
			get => _createdDateTime;
			set
			{
				if (_createdDateTime != value)
				{
					_createdDateTime = value;
					OnNotifyPropertyChanged();
				}
			}
		}

		public string description
		{
			get => _description;
			set
			{
				if (_description != value)
				{
					_description = value;
					OnNotifyPropertyChanged();
				}
			}
		}

		public string[] groupTypes { get; set; }

		/// <summary>
		/// The flag is written even when it equals its default, overriding any serializer-wide
		/// setting that drops defaults.
		/// </summary>
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool? mailEnabled { set; get; }

		public string mailNickname { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool? securityEnabled { set; get; }

		[JsonIgnore]
		public AzureGroupType GroupType
		{
			// Unknown unless both flags are set. Mail-only with no group types is Distribution,
			// both flags with none is MailEnabledSecurity, and security-only with none is
			// Security. Anything else falls through to Microsoft365, for example mail on, security
			// off and groupTypes holding one entry. groupTypes must be non-null once both flags
			// are set, because its Length is read.
			get
			{
				if (mailEnabled == null ||
					securityEnabled == null)
				{
					return AzureGroupType.Unknown;
				}

				if (mailEnabled == true && securityEnabled == false && groupTypes.Length == 0)
				{
					return AzureGroupType.Distribution;
				}

				if (mailEnabled == true && securityEnabled == true && groupTypes.Length == 0)
				{
					return AzureGroupType.MailEnabledSecurity;
				}

				if (mailEnabled == false && securityEnabled == true && groupTypes.Length == 0)
				{
					return AzureGroupType.Security;
				}

				return AzureGroupType.Microsoft365;
			}
		}

		private string GetRandomNickname()
		{
			return Guid.NewGuid().ToString().Substring(0, 10);
		}

		public override string ToString()
		{
			return "Group:" + displayName;
		}

		public enum AzureGroupType
		{
			Microsoft365,
			Security,
			MailEnabledSecurity,
			Distribution,
			Unknown
		}
	}
}

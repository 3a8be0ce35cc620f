/*
 * Holds organization branding and localized notification settings. Clone makes a deep copy, while
 * equality compares only the two string fields, ignoring case.
 */
using evlaDex.Shared.Models;
using System;

namespace TordeNia
{
	public class ConflictingProcessGlobalSettings : Model<ConflictingProcessGlobalSettings>
	{
		public string CompanyLogoPath { get; set; } = string.Empty;


		public string OrganizationName { get; set; } = string.Empty;


		public LocalizedNotificationSettingsCollection LocalizationSettings { get; set; } = new LocalizedNotificationSettingsCollection();


		public override ConflictingProcessGlobalSettings Clone()
		{
			// A null LocalizationSettings becomes a new empty collection in the copy, so a clone
			// never has a null collection.
			return new ConflictingProcessGlobalSettings
			{
				CompanyLogoPath = CompanyLogoPath,
				OrganizationName = OrganizationName,
				LocalizationSettings = LocalizationSettings?.Clone() ?? new LocalizedNotificationSettingsCollection()
			};
		}

		public static bool operator ==(ConflictingProcessGlobalSettings first, ConflictingProcessGlobalSettings second)
		{
			// The object casts force a reference comparison and keep this operator from calling
			// itself.
			if ((object)first == second)
			{
				return true;
			}
			if ((object)first == null && (object)second == null)
			{
				return true;
			}
			if ((object)first == null || (object)second == null)
			{
				return false;
			}
			// The path and the name are compared ordinally ignoring case, so "Logo.png" equals
			// "LOGO.PNG". LocalizationSettings is not compared, so settings that differ only there
			// are equal.
			if (string.Compare(first.CompanyLogoPath, second.CompanyLogoPath, StringComparison.OrdinalIgnoreCase) == 0)
			{
				return string.Compare(first.OrganizationName, second.OrganizationName, StringComparison.OrdinalIgnoreCase) == 0;
			}
			return false;
		}

		public static bool operator !=(ConflictingProcessGlobalSettings first, ConflictingProcessGlobalSettings second)
		{
			return !(first == second);
		}

		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return false;
			}
			if (!(obj is ConflictingProcessGlobalSettings))
			{
				return false;
			}
			return this == (ConflictingProcessGlobalSettings)obj;
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}
	}
}

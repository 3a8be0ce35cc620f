/*
 * Holds organization branding and localized notification settings. Clone copies the strings and
 * clones the localization collection, and replaces a null collection with an empty one. Equality
 * compares only the logo path and organization name, ignoring case. LocalizationSettings is
 * ignored, so two instances that differ only in localization are equal.
 */
using evlaDex.Shared.Models;
using System;

#pragma warning disable CS1591

namespace TordeNia
{
  public class ConflictingProcessGlobalSettings : Model<ConflictingProcessGlobalSettings>
  {
    public override ConflictingProcessGlobalSettings Clone() => new ConflictingProcessGlobalSettings()
    {
      CompanyLogoPath = this.CompanyLogoPath,
      OrganizationName = this.OrganizationName,
      LocalizationSettings = this.LocalizationSettings?.Clone() ?? new LocalizedNotificationSettingsCollection()
    };

    public string CompanyLogoPath { get; set; } = string.Empty;

    public string OrganizationName { get; set; } = string.Empty;

    public LocalizedNotificationSettingsCollection LocalizationSettings { get; set; } = new LocalizedNotificationSettingsCollection();

    public static bool operator ==(ConflictingProcessGlobalSettings first, ConflictingProcessGlobalSettings second)
    {
      if ((object) first == (object) second)
        return true;
      if ((object) first == null && (object) second == null)
        return true;
      if ((object) first == null || (object) second == null)
        return false;
      // string.Compare treats two nulls as equal, and null as less than any string.
      return string.Compare(first.CompanyLogoPath, second.CompanyLogoPath, StringComparison.OrdinalIgnoreCase) == 0 && string.Compare(first.OrganizationName, second.OrganizationName, StringComparison.OrdinalIgnoreCase) == 0;
    }

    public static bool operator !=(ConflictingProcessGlobalSettings first, ConflictingProcessGlobalSettings second) => !(first == second);

    public override bool Equals(object obj)
    {
      if (obj == null || !(obj is ConflictingProcessGlobalSettings))
        return false;
      return this == (ConflictingProcessGlobalSettings) obj;
    }

    public override int GetHashCode() => base.GetHashCode();
}
#pragma warning restore
}

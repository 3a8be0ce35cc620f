/*
 * Describes a certificate's validity dates, store, identity strings and trust flags. String fields
 * default to empty. Clone is a MemberwiseClone, whose fields are strings, DateTimes and bools.
 */
using evlaDex.Shared.Models;
using System;

#pragma warning disable CS1591

namespace TordeNia
{
  public class Certificate : Model<Certificate>
  {
    public DateTime NotBefore { get; set; }

    public DateTime NotAfter { get; set; }

    public bool IsInTrustedPublisher { get; set; }

    public bool IsInRootAuthority { get; set; }

    public bool IsSelfSigned { get; set; }

    public string EffectiveDate
    {
      get
      {
        // An unset default DateTime shows as an empty string. Otherwise the "g" format gives the
        // short date and short time in the current culture.
        return this.NotBefore == new DateTime() ? string.Empty : this.NotBefore.ToString("g");
      }
    }

    public string ExpirationDate
    {
      get
      {
        return this.NotAfter == new DateTime() ? string.Empty : this.NotAfter.ToString("g");
      }
    }

    public string Subject { get; set; } = string.Empty;

    public string Issuer { get; set; } = string.Empty;

    public string Thumbprint { get; set; } = string.Empty;

    public string FriendlyName { get; set; } = string.Empty;

    public string StoreName { get; set; } = string.Empty;

    public string Usage { get; set; } = string.Empty;

    public string PublicKeyInfo { get; set; } = string.Empty;

    public override Certificate Clone() => (Certificate) this.MemberwiseClone();
}
#pragma warning restore
}

/*
 * A plain certificate record holding validity dates, names, a thumbprint and store flags, with
 * display strings for the two dates.
 */
using evlaDex.Shared.Models;
using System;

namespace TordeNia
{
	public class Certificate : Model<Certificate>
	{
		public DateTime NotBefore
		{
			get;
			set;
		}

		public DateTime NotAfter
		{
			get;
			set;
		}

		public string Subject { get; set; } = string.Empty;


		public string Issuer { get; set; } = string.Empty;


		public string Thumbprint { get; set; } = string.Empty;


		public bool IsInTrustedPublisher
		{
			get;
			set;
		}

		public bool IsInRootAuthority
		{
			get;
			set;
		}

		public bool IsSelfSigned
		{
			get;
			set;
		}

		public string FriendlyName { get; set; } = string.Empty;


		public string StoreName { get; set; } = string.Empty;


		public string Usage { get; set; } = string.Empty;


		public string PublicKeyInfo { get; set; } = string.Empty;


		/// <summary>
		/// Returns NotBefore in the current culture's "g" short date and time format, or an empty
		/// string when it equals default(DateTime).
		/// </summary>
		public string EffectiveDate
		{
			get
			{
				DateTime notBefore = NotBefore;
				DateTime dateTime = default(DateTime);
				if (notBefore != dateTime)
				{
					notBefore = NotBefore;
					return notBefore.ToString("g");
				}
				return string.Empty;
			}
		}

		public string ExpirationDate
		{
			get
			{
				DateTime notAfter = NotAfter;
				DateTime dateTime = default(DateTime);
				if (notAfter != dateTime)
				{
					notAfter = NotAfter;
					return notAfter.ToString("g");
				}
				return string.Empty;
			}
		}

		/// <summary>
		/// Every property is a value type or a string, so a memberwise copy shares nothing mutable
		/// with the original.
		/// </summary>
		public override Certificate Clone()
		{
			return (Certificate)MemberwiseClone();
		}
	}
}

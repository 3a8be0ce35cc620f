/*
 * Plain property bags that mirror one application-registration JSON record, with
 * RegisteredApplication as the root and the other classes as its nested objects and array
 * elements. They hold no logic and share no state. A deserializer fills them by matching property
 * names to JSON keys, so renaming a property stops that key from binding. Many fields are typed
 * object or object[], which leaves the caller to inspect their shape at run time.
 */
using System;

namespace CyraTia
{
	/// <summary>
	/// Property names are the JSON names as they stand, so Json.NET binds them without attributes.
	/// </summary>
	public class RegisteredApplication
	{
		public string id { get; set; }
		/// <summary>
		/// Properties typed object accept any JSON value. Json.NET hands back a JToken for objects
		/// and arrays, and a plain value otherwise.
		/// </summary>
		public object deletedDateTime { get; set; }
		public object[] addIns { get; set; }
		/// <summary>
		/// appId is a separate key from id, and each binds on its own as a string.
		/// </summary>
		public string appId { get; set; }
		public object applicationTemplateId { get; set; }
		public object[] identifierUris { get; set; }
		/// <summary>
		/// Non-nullable fields fall back to DateTime.MinValue or false when the JSON omits them.
		/// </summary>
		public DateTime createdDateTime { get; set; }
		public object description { get; set; }
		public string displayName { get; set; }
		public bool isAuthorizationServiceEnabled { get; set; }
		public object isDeviceOnlyAuthSupported { get; set; }
		public object isFallbackPublicClient { get; set; }
		public object groupMembershipClaims { get; set; }
		public object notes { get; set; }
		public bool oauth2RequirePostResponse { get; set; }
		public object optionalClaims { get; set; }
		public object[] orgRestrictions { get; set; }
		public string publisherDomain { get; set; }
		public string signInAudience { get; set; }
		public object[] tags { get; set; }
		public object tokenEncryptionKeyId { get; set; }
		public object uniqueName { get; set; }
		/// <summary>
		/// Nested objects stay null when their key is missing or null in the JSON, so callers
		/// reading a chain such as web.implicitGrantSettings must check each step.
		/// </summary>
		public Verifiedpublisher verifiedPublisher { get; set; }
		public Api api { get; set; }
		public object[] appRoles { get; set; }
		public Publicclient publicClient { get; set; }
		public Info info { get; set; }
		public object[] keyCredentials { get; set; }
		public Parentalcontrolsettings parentalControlSettings { get; set; }
		/// <summary>
		/// Array properties are null when the key is absent, and a zero-length array when the JSON
		/// holds an empty array.
		/// </summary>
		public Passwordcredential[] passwordCredentials { get; set; }
		public Requiredresourceaccess[] requiredResourceAccess { get; set; }
		public Web web { get; set; }
		public Spa spa { get; set; }
	}

	/// <summary>
	/// Class names here do not affect binding. Only the property names must match the JSON keys.
	/// </summary>
	public class Verifiedpublisher
	{
		public object displayName { get; set; }
		public object verifiedPublisherId { get; set; }
		public object addedDateTime { get; set; }
	}

	public class Api
	{
		public object requestedAccessTokenVersion { get; set; }
		public object acceptMappedClaims { get; set; }
		public object[] knownClientApplications { get; set; }
		public object[] oauth2PermissionScopes { get; set; }
		public object[] preAuthorizedApplications { get; set; }
		public object[] resourceSpecificApplicationPermissions { get; set; }
	}

	public class Publicclient
	{
		/// <summary>
		/// Publicclient, Web and Spa each carry their own redirectUris, and each list binds under
		/// its own parent key.
		/// </summary>
		public object[] redirectUris { get; set; }
	}

	public class Info
	{
		public object termsOfServiceUrl { get; set; }
		public object supportUrl { get; set; }
		public object privacyStatementUrl { get; set; }
		public object marketingUrl { get; set; }
		public object logoUrl { get; set; }
	}

	public class Parentalcontrolsettings
	{
		public object[] countriesBlockedForMinors { get; set; }
		/// <summary>
		/// legalAgeGroupRule is kept as a raw string and is not checked against any set of values.
		/// </summary>
		public string legalAgeGroupRule { get; set; }
	}

	public class Web
	{
		public object[] redirectUris { get; set; }
		public object homePageUrl { get; set; }
		public object logoutUrl { get; set; }
		public Implicitgrantsettings implicitGrantSettings { get; set; }
	}

	public class Implicitgrantsettings
	{
		public bool enableIdTokenIssuance { get; set; }
		public bool enableAccessTokenIssuance { get; set; }
	}

	public class Spa
	{
		public object[] redirectUris { get; set; }
	}

	public class Passwordcredential
	{
		public object customKeyIdentifier { get; set; }
		/// <summary>
		/// These two dates are non-nullable DateTime, so a JSON null under either key fails
		/// deserialization instead of yielding null.
		/// </summary>
		public DateTime endDateTime { get; set; }
		public string keyId { get; set; }
		public DateTime startDateTime { get; set; }
		public object secretText { get; set; }
		public string hint { get; set; }
		public string displayName { get; set; }
	}

	public class Requiredresourceaccess
	{
		public string resourceAppId { get; set; }
		/// <summary>
		/// Each entry pairs one resourceAppId with its resourceAccess list. In Resourceaccess, id
		/// and type stay plain strings and are not parsed or checked.
		/// </summary>
		public Resourceaccess[] resourceAccess { get; set; }
	}

	public class Resourceaccess
	{
		public string id { get; set; }
		public string type { get; set; }
	}
}

/*
 * Data records for ConfigMgr site objects such as collections, distribution points, content,
 * security categories, update packages and category instances, most carrying a static ClassName
 * with the SMS class name they mirror. Several types fill their properties from raw values passed
 * to constructors. SmsDistributionPointGroup converts loosely typed objects and turns DBNull or
 * unparsable input into fallback values instead of throwing. SmsSecuredCategory and
 * SmsSoftwareUpdatesPackage add equality and ordering so instances can be compared, deduplicated
 * or sorted. The types hold no shared state and need no call order.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using evlaDex.Shared.Models;

namespace TordeNia.ConfigMgr
{
	/// <summary>
	/// ConfigMgrModel
	/// 
	/// A class represent ConfigMgr collection.
	/// </summary>
	public class ConfigMgrCollection : Model<ConfigMgrCollection>
	{
		/// <summary>
		/// ClassName:	SMS_Collection
		/// 
		///	ClassDescription: A collection of SMS site systems.
		/// </summary>
		public static readonly string ClassName = "SMS_Collection";
        public string CollectionID { get; set; }
		public string CollectionName { get; set; }
		public int MemberCount { get; set; }
    }

    public class DistributionPointInfo : Model<DistributionPointInfo>
    {
        /// <summary>
		/// ClassName:	SMS_DistributionPointInfo
		/// 
		///	ClassDescription: A class of SMS_DistributionPointInfo.
		/// </summary>
		public static readonly string ClassName = "SMS_DistributionPointInfo";
        
        public string NALPath { get; set; }
        public string ServerName { get; set; }
        public string SiteCode { get; set; }
        public bool SslEnabled { get; set; }
    }
    /// <summary>
    /// SmsContent
    /// 
    /// A class represent SMS_Content.
    /// </summary>
    public class SmsContent
    {
        /// <summary>
		/// ClassName:	SMS_Content
		/// 
		///	ClassDescription: A class of SMS_Content.
		/// </summary>
		public static readonly string ClassName = "SMS_Content";
        
        public string ContentDescription { get; set; }
        public int ContentFlags { get; set; }
        public string ContentHash { get; set; }
        public int ContentHashVersion { get; set; }
        public int ContentID { get; set; }
        public string ContentSource { get; set; }
        public int ContentType { get; set; }
        public string ContentUniqueID { get; set; }
        public int ContentVersion { get; set; }

        public int ObjectTypeId { get; set; }

        public string PackageID { get; set; }
        public string RelatedContentID { get; set; }
        public string SecurityKey { get; set; }

        public override string ToString()
        {
            // A null ContentSource prints as empty text, e.g. "[ContentId: 7] [ContentVersion: 2]
            // [ContentSource: ]".
            return $"[ContentId: {ContentID}] [ContentVersion: {ContentVersion}] [ContentSource: {ContentSource}]";
        }
    }

    /// <summary>
	/// SmsDistributionPointGroup
	/// 
	/// A class represent SMS_DistributionPointGroup.
	/// </summary>
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
	public class SmsDistributionPointGroup : Model<SmsDistributionPointGroup>
	{
		/// <summary>
		/// ClassName:	SMS_DistributionPointGroup
		/// 
		///	ClassDescription: A class of SMS_DistributionPointGroup.
		/// </summary>
		public static readonly string ClassName = "SMS_DistributionPointGroup";

        /// <summary>
        /// These start as empty strings, and the initializers run in every constructor, so a group
        /// built from only a name still has "" for GroupId and Description rather than null.
        /// </summary>
        public string GroupId { get; set; } = string.Empty;
        public string Name { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;

        public SmsDistributionPointGroup()
        {
        }

        /// <summary>
        /// Arguments are loose objects, such as database column values. This constructor runs the
        /// (name, groupId) one, which runs the (name) one, so Name is set first, then GroupId, then
        /// Description and MemberCount.
        /// </summary>
        public SmsDistributionPointGroup (object name, object description, object memberCount, object groupId)
            : this(name, groupId)
        {
            Description = GetString(description, nameof(description));
            MemberCount = GetInteger(memberCount);
        }

        public SmsDistributionPointGroup(object name, object groupId)
            : this(name)
        {
            GroupId = GetString(groupId, nameof(groupId));
        }

        public SmsDistributionPointGroup(object name)
        {
            Name = GetString(name, nameof(name));
        }


        /// <summary>
        /// Only the four-argument constructor or a direct set gives this a value; the other
        /// constructors leave it at 0.
        /// </summary>
        public int MemberCount { get; set; }

        private int GetInteger(object value)
        {
            try
            {
                // DBNull gives 0, and anything else is parsed from its text, so a boxed 12 or the
                // string "12" gives 12. A null value, text like "abc" or "2.5", or a number beyond
                // int range such as "3000000000" throws, and the catch returns 0.
                return value is DBNull ? 0 : int.Parse(value.ToString());
            }
            catch
            {
                return 0;
            }
        }

        private string GetString(object value, string parameterName)
        {
            try
            {
                // DBNull becomes a message naming the parameter, e.g. "description is DBNull.
                // Please fix!", which is stored as the property value. A null value throws on
                // ToString, and the catch returns an empty string.
                return value is DBNull ? $"{parameterName} is DBNull. Please fix!" : value.ToString();
            }
            catch
            {
                return string.Empty;
            }
        }
    }

    /// <summary>
    /// SmsSecuredCategory
    /// 
    /// A class represent SMS_SecuredCategory.
    /// </summary>
    public class SmsSecuredCategory : Model<SmsSecuredCategory>, IEquatable<SmsSecuredCategory>
    {
        /// <summary>
		/// ClassName:	SMS_SecuredCategory
		/// 
		///	ClassDescription: A class of SMS_SecuredCategory.
		/// </summary>
		public static readonly string ClassName = "SMS_SecuredCategory";

        public string CategoryDescription { get; set; }

        public string CategoryId { get; set; }

        public string CategoryName { get; set; }

        public int NumberOfAdmins { get; set; }

        public int NumberOfObjects { get; set; }

        public bool Equals(SmsSecuredCategory other)
        {
            if (other == null)
                return false;

            // Two categories match when both CategoryId and CategoryName agree ignoring case;
            // description and counts are not compared. Example: Id "A1" with Name "Default" equals
            // Id "a1" with Name "DEFAULT". Two null Ids also count as equal.
            return String.Equals(this.CategoryId, other.CategoryId, StringComparison.OrdinalIgnoreCase) && String.Equals(this.CategoryName, other.CategoryName, StringComparison.OrdinalIgnoreCase);
        }
        public override bool Equals(Object obj)
        {
            // An object that is null or not an SmsSecuredCategory returns false before the typed
            // comparison runs.
            return obj is SmsSecuredCategory && this.Equals((SmsSecuredCategory)obj);
        }

        public override int GetHashCode()
        {
            // The hash comes from concatenating Id and Name, where a null part adds nothing.
            return (this.CategoryId + this.CategoryName).GetHashCode();
        }

        public override string ToString()
        {
            // Returns the name alone, which is null when CategoryName was never set.
            return this.CategoryName;
        }
    }

    /// <summary>
    /// SmsSoftwareUpdatesPackage
    /// 
    /// A class represent SMS_SoftwareUpdatesPackage.
    /// </summary>
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class SmsSoftwareUpdatesPackage : IComparable<SmsSoftwareUpdatesPackage>
    {
        /// <summary>
        /// The properties are get-only, so these three values are fixed for the life of the
        /// instance.
        /// </summary>
        public SmsSoftwareUpdatesPackage(string packageId, string name, string pkgSourcePath)
        {
            PackageID = packageId;
            Name = name;
            PkgSourcePath = pkgSourcePath;
        }

        public string Name { get; }
        public string PackageID { get; }
        public string PkgSourcePath { get; }

        public int CompareTo(SmsSoftwareUpdatesPackage other)
        {
            if (other == null)
                return -1;
            // Orders by PackageID with string.CompareTo, which uses the current culture, so this
            // instance's PackageID must not be null. A null other returns -1, which places
            // non-null packages before null ones.
            return this.PackageID.CompareTo(other.PackageID);
        }

        public override string ToString()
        {
            return this.PackageID + ": " + this.Name;
        }
    }



    /// <summary>
	/// SmsUpdateCategoryInstance
	/// 
	/// A class represent SMS_UpdateCategoryInstance.
	/// </summary>
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
	public struct SmsUpdateCategoryInstance
    {
        /// <summary>
		/// ClassName:	SMS_UpdateCategoryInstance
		/// 
		///	ClassDescription: A class of SMS_UpdateCategoryInstance.
		/// </summary>
		public static readonly string ClassName = "SMS_UpdateCategoryInstance";

        /// <summary>
        /// The parameter order differs from the property names: name fills
        /// LocalizedCategoryInstanceName and enabled fills IsSubscribed. As a struct the value is
        /// copied on assignment, so setting a property on a copy, such as one read from a List
        /// indexer, leaves the stored value unchanged.
        /// </summary>
        public SmsUpdateCategoryInstance(int id, string uniqueId, string name, PelbeFen.Enums.SmsCategoryTypeName type, bool enabled)
        {
            CategoryInstanceID = id;
            CategoryInstance_UniqueID = uniqueId;
            CategoryTypeName = type;
            LocalizedCategoryInstanceName = name;
            IsSubscribed = enabled;
        }

		public int    CategoryInstanceID             { get; set; }
		public string CategoryInstance_UniqueID      { get; set; }
		public PelbeFen.Enums.SmsCategoryTypeName CategoryTypeName { get; set; }
		public bool   IsSubscribed                   { get; set; }
		public string LocalizedCategoryInstanceName  { get; set; }

        public override string ToString()
        {
            return $"[ID: {CategoryInstanceID}] [Name: {LocalizedCategoryInstanceName}] [Type: {CategoryTypeName}] [IsSubscribed: {IsSubscribed}]";
        }
    }

    public class SMSProviderLocation : Model<SMSProviderLocation>
    {
        /// <summary>
        /// There is no parameterless constructor, so callers must pass all four values; the
        /// properties stay settable afterwards.
        /// </summary>
        public SMSProviderLocation( string machine, string namespacePath, bool providerForLocalSite, string siteCode)
        {
            Machine = machine;
            NamespacePath = namespacePath;
            ProviderForLocalSite = providerForLocalSite;
            SiteCode = siteCode;
        }

        public string Machine { get; set; }
        public string NamespacePath { get; set; }
        public bool ProviderForLocalSite { get; set; }
        public string SiteCode { get; set; }
    }

    /// <summary>
	/// UserExperience
	/// 
	/// A class represent UserExperience by IntuneApp.
	/// </summary>
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class UserExperience : Model<UserExperience>
    {
        /// <summary>
        /// This property and the others down to RestartBehavior have no initializers, so they start
        /// as false, 0 or the enum's zero value.
        /// </summary>
        public bool AllowEditInstallationBehavior { get; set; }
        public bool AllowEditLogonRequirement { get; set; }
        public bool AllowEditUserInteraction { get; set; }
        public bool AllowUserInteraction { get; set; }
        public bool CanDefineAvailableSettings { get; set; }
        public bool CanEditInstallationBehavior { get; set; }
        public int EstimatedRuntime { get; set; }
        public evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; }
        public PelbeFen.Enums.LogonRequirement LogonRequirement { get; set; }
        public int MaxRuntime { get; set; }

        public PelbeFen.Enums.ProgramVisibility ProgramVisibility { get; set; }
        public PelbeFen.Enums.RestartBehavior RestartBehavior { get; set; }

        /// <summary>
        /// This flag and every property below it start true, so a new instance has all of them set
        /// until a caller clears one.
        /// </summary>
        public bool CanEditLogonRequirement { get; set; } = true;

        public bool CanEditUserInteraction { get; set; } = true;

        public bool InheritAllowUserInteraction { get; set; } = true;

        public bool InheritEstimatedRuntime { get; set; } = true;

        public bool InheritInstallationBehavior { get; set; } = true;

        public bool InheritLogonRequirement { get; set; } = true;

        public bool InheritMaxRuntime { get; set; } = true;

        public bool InheritProgramVisibility { get; set; } = true;

        public bool InheritRestartBehavior { get; set; } = true;
    }

}

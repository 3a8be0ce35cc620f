/*
 * Immutable value holding a category's name, instance id and unique id. It displays and sorts by
 * Name.
 */
using System;

public struct SmsCategory : IComparable<SmsCategory>
{
    #pragma warning disable CS1591
    public SmsCategory(string name, int instanceID, string uniqueID)
    {
      this.Name = name;
      this.InstanceID = instanceID;
      this.UniqueID = uniqueID;
    }

    public int InstanceID { get; }

    public string Name { get; }

    public string UniqueID { get; }

    public override string ToString() => this.Name;

    /// <summary>
    /// The comparison uses the current culture. A default struct has a null Name, and comparing it
    /// throws.
    /// </summary>
    public int CompareTo(SmsCategory other) => this.Name.CompareTo(other.Name);

    public static readonly string ClassName = "SMS_CategoryInstance";

    public enum CategoryType
    {
      AppCategories,
      CatalogCategories,
    }
}
#pragma warning restore

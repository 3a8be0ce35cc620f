/*
 * An immutable value type for a named category instance, displayed and ordered by Name with
 * culture-sensitive string comparison. CategoryType lists two kinds, but no instance stores one.
 */
using System;

public struct SmsCategory : IComparable<SmsCategory>
{
	public static readonly string ClassName = "SMS_CategoryInstance";

	public enum CategoryType
	{
		AppCategories = 0,
		CatalogCategories = 1
	}

	public int InstanceID
	{
		get;
	}

	public string Name
	{
		get;
	}

	public string UniqueID
	{
		get;
	}

	public SmsCategory(string name, int instanceID, string uniqueID)
	{
		Name = name;
		InstanceID = instanceID;
		UniqueID = uniqueID;
	}

	public override string ToString()
	{
		return Name;
	}

	public int CompareTo(SmsCategory other)
	{
		return Name.CompareTo(other.Name);
	}
}

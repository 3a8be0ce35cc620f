/*
 * A mutable folder node with a name, an id and child folders, forming a tree that displays and
 * sorts by Name. ChildFolders starts as an empty list under both constructors.
 */
using System;
using System.Collections.Generic;

public class SmsConsoleFolder : IComparable<SmsConsoleFolder>
{
	public static readonly string ClassName = "SMS_ObjectContainerNode";

	public string Name
	{
		get;
		set;
	}

	public int Id
	{
		get;
		set;
	}

	public List<SmsConsoleFolder> ChildFolders
	{
		get;
		set;
	} = new List<SmsConsoleFolder>();

	public SmsConsoleFolder()
	{
	}

	public SmsConsoleFolder(string folderName, int folderId)
	{
		Name = folderName;
		Id = folderId;
	}

	public override string ToString()
	{
		return Name;
	}

	public int CompareTo(SmsConsoleFolder other)
	{
		return Name.CompareTo(other.Name);
	}
}

/*
 * Mutable folder node with a name, an id and child folders, forming a tree. It displays and sorts
 * by Name.
 */
using System;
using System.Collections.Generic;

#pragma warning disable CS1591

public class SmsConsoleFolder : IComparable<SmsConsoleFolder>
{
  public List<SmsConsoleFolder> ChildFolders { get; set; } = new List<SmsConsoleFolder>();

  public SmsConsoleFolder()
  {
  }

  public SmsConsoleFolder(string folderName, int folderId)
  {
    this.Name = folderName;
    this.Id = folderId;
  }

  public string Name { get; set; }

  public int Id { get; set; }

  public override string ToString() => this.Name;

  /// <summary>
  /// The comparison uses the current culture. A folder built with the parameterless constructor has
  /// a null Name, so comparing it throws.
  /// </summary>
  public int CompareTo(SmsConsoleFolder other) => this.Name.CompareTo(other.Name);

  public static readonly string ClassName = "SMS_ObjectContainerNode";
}
#pragma warning restore

/*
 * Data classes for one finished sync run: its timing, trigger, the schedules that fired it, scope,
 * per-target package counts, outcome and recorded items. Collection, string and scope properties
 * start non-null, though the report builder still guards against null.
 */
using System;
using System.Collections.Generic;
using LiteDB;

namespace AlroRex.Reporting;

public sealed class SyncResult
{
	/// <summary>
	/// Each new instance gets a fresh ID unless another is assigned through the setter.
	/// </summary>
	public Guid Id { get; set; } = Guid.NewGuid();
	public DateTime StartUtc { get; set; }
	public DateTime EndUtc { get; set; }
	public string TriggerType { get; set; } = string.Empty;
	public List<SyncResultSchedule> TriggeringSchedules { get; set; } = new List<SyncResultSchedule>();
	public SyncResultScopeSummary Scope { get; set; } = new SyncResultScopeSummary();
	public List<SyncResultTargetSummary> Targets { get; set; } = new List<SyncResultTargetSummary>();
	public bool Succeeded { get; set; }
	public string ErrorMessage { get; set; } = string.Empty;
	public int ItemCount { get; set; }
	public List<string> PublishedItemNames { get; set; } = new List<string>();

	/// <summary>
	/// LiteDB's BsonIgnore keeps Items out of the stored document, so the item list is not
	/// persisted with the result; when it is empty, the report shows its "no items" row.
	/// </summary>
	[BsonIgnore]
	public List<SyncResultItem> Items { get; set; } = new List<SyncResultItem>();
}

public sealed class SyncResultSchedule
{
	public Guid Id { get; set; }
	public string Name { get; set; } = string.Empty;
}

public sealed class SyncResultScopeSummary
{
	public bool PriorityOnly { get; set; }
	public string Targets { get; set; } = string.Empty;
	public string Sources { get; set; } = string.Empty;
	public string Tenants { get; set; } = string.Empty;
}

public sealed class SyncResultTargetSummary
{
	public string Target { get; set; } = string.Empty;
	public int CandidatePackages { get; set; }
	public int ProcessedPackages { get; set; }
	public int Published { get; set; }
	public int Updated { get; set; }
	public int Failed { get; set; }
	public int FilteredPackages { get; set; }
	public int SkippedPackages { get; set; }
}

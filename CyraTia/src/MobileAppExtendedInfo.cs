/*
 * Gathers one app's data from a batch reply entry: its id, categories, install summary and
 * assignments. The two lists are get-only and are filled by AddRange.
 */
using System.Collections.Generic;
using TordeNia.Intune;

namespace CyraTia
{
	public class MobileAppExtendedInfo
	{
		public MobileAppExtendedInfo()
		{
		}

		public override string ToString()
		{
			return $"App Id: {AppId}, {Categories.Count} Categor{(Categories.Count < 2 ? "y" : "ies")}, {Assignments.Count} Assignment{(Assignments.Count < 2 ? "" : "s")}";
		}

		public string AppId { get; set; } = string.Empty;
		public List<MobileAppCategory> Categories { get; } = new List<MobileAppCategory>();
		public MobileAppInstallSummary InstallSummary { get; set; } = new MobileAppInstallSummary();
		public List<MobileAppAssignment> Assignments { get; } = new List<MobileAppAssignment>();
	}
}

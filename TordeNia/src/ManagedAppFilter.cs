/*
 * Holds filter criteria for managed apps: name and vendor text, an enabled flag, and a count that
 * defaults to 1 with GreaterThanOrEqual.
 */
using static PelbeFen.Enums;
using evlaDex.Shared.Models;
using System;

namespace TordeNia
{
	public class ManagedAppFilter : Model<ManagedAppFilter>
	{
		public int AppCountFilter { get; set; } = 1;

		public Boolean AppEnabledFilter { get; set; } = true;

		public String AppNameFilter { get; set; } = String.Empty;

		public String AppVendorFilter { get; set; } = String.Empty;

		public ComparisonOperator ComparisonOperator { get; set; } = ComparisonOperator.GreaterThanOrEqual;
	}
}

/*
 * Groups the packages queued for one tenant into four lists that start empty and can be filled but
 * not replaced. Only the tenant's Id is kept from the constructor, and HasPackagesToPublish is
 * true when any list has an entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
	public class TenantPackagesToProcess
	{
		public List<Package> ApplicationsToPublish
		{
			get;
		} = new List<Package>();


		public List<Package> CustomApplicationsToPublish
		{
			get;
		} = new List<Package>();


		public List<Package> CustomUpdatesToPublish
		{
			get;
		} = new List<Package>();


		public List<Package> UpdatesToPublish
		{
			get;
		} = new List<Package>();


		public bool HasPackagesToPublish => ApplicationsToPublish.Any() || CustomApplicationsToPublish.Any() || UpdatesToPublish.Any() || CustomUpdatesToPublish.Any();

		public Guid TenantId
		{
			get;
		}

		public TenantPackagesToProcess(TordeNia.Intune.Tenant tenant)
		{
			TenantId = tenant.Id;
		}
	}
}

using System;

namespace PelbeFen
{
	/// <summary>
	/// Describes a <see cref="VelverenRole" /> for the Workstation UI: the label an administrator sees for the group and a plain description of what it allows.
	/// </summary>
	[AttributeUsage(AttributeTargets.Field, Inherited = false, AllowMultiple = false)]
	public sealed class VelverenRoleInfoAttribute : Attribute
	{
		/// <param name="friendlyName">The label shown for the role, such as <c>Staged Content Reader</c>.</param>
		/// <param name="description">What the role allows.</param>
		public VelverenRoleInfoAttribute(string friendlyName, string description)
		{
			// Both values are stored as given; no check is made for null or empty text.
			FriendlyName = friendlyName;
			Description = description;
		}

		/// <summary>
		/// The label shown for the role.
		/// </summary>
		public string FriendlyName { get; }

		/// <summary>
		/// What the role allows, and so why it was granted.
		/// </summary>
		public string Description { get; }
	}
}

using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace CalteVan.ViewModel.Settings.Tabs
{
	/// <summary>
	/// Compares objects by reference instead of by Equals override.
	/// Used to prevent infinite recursion with navigation property cycles.
	/// </summary>
	/// <typeparam name="T">The type to compare.</typeparam>
	internal sealed class ReferenceComparer<T> : IEqualityComparer<T>
		where T : class
	{
		/// <summary>
		/// Holds no state, so one shared instance serves every caller; the private constructor
		/// keeps this the only instance.
		/// </summary>
		public static readonly ReferenceComparer<T> Instance = new();

		private ReferenceComparer() { }

		/// <summary>
		/// Reference equality comparison.
		/// </summary>
		public bool Equals(T? x, T? y) => ReferenceEquals(x, y);

		/// <summary>
		/// Gets hash code based on reference identity.
		/// Uses RuntimeHelpers.GetHashCode to bypass any custom GetHashCode overrides.
		/// </summary>
		public int GetHashCode(T obj) => RuntimeHelpers.GetHashCode(obj);
	}
}

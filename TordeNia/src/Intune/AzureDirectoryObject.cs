/*
 * Base directory object for Graph entities. It holds an id, an @odata.type string and a display
 * name, and raises PropertyChanged when the display name changes to a different value. Subclasses
 * reuse OnNotifyPropertyChanged in their own setters.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
	public class AzureDirectoryObject : INotifyPropertyChanged
	{
		private string _displayName = string.Empty;

		public event PropertyChangedEventHandler PropertyChanged;

#pragma warning disable IDE1006 // Naming Styles
		[JsonProperty("@odata.type")]
        public string dataType { get; set; } = string.Empty;
		public string id { get; set; } = string.Empty;
#pragma warning restore IDE1006 // Naming Styles

		/// <summary>
		/// CallerMemberName fills in the calling property's name, so setters call this with no
		/// argument. Nothing is raised when no handler is attached.
		/// </summary>
		protected void OnNotifyPropertyChanged([CallerMemberName] string memberName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(memberName));
		}

		public string displayName
		{
			get
			{
				return _displayName;
			}
			set
			{
				// Assigning an equal string raises no event.
				if (_displayName != value)
				{
					_displayName = value;
					OnNotifyPropertyChanged();
				}
			}
		}

		public override string ToString()
		{
			return "Object:" + this.displayName;
		}
	}
}

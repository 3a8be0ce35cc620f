/*
 * Collects messages, each tied to a SettingTab, in a list that reports whether it holds any.
 */
using System;
using System.Collections.Generic;

namespace TordeNia
{
	public class MisconfiguredItem
	{
		public MisconfiguredItem(string text, SettingTab tab)
		{
			// Only the constructor rejects null or empty text; the Text setter does not check it.
			if (string.IsNullOrEmpty(text))
				throw new ArgumentException("Argument is mandatory", "text");

			this.Text = text;
			this.Tab = tab;
		}

		public string Text { get; set; }
		public SettingTab Tab { get; set; }
	}

	public class MisconfiguredItemCollection : List<MisconfiguredItem>
	{
		public bool HasMisconfiguredItems
		{
			get { return this.Count > 0; }
		}
	}
}

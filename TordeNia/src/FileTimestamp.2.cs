/*
 * A mutable record pairing a file name with a timestamp, a hash and two status flags.
 */
using System;

namespace TordeNia
{
	public class FileTimestamp
	{
		public string FileName
		{
			get;
			set;
		}

		public DateTime TimeStamp
		{
			get;
			set;
		}

		public string Hash
		{
			get;
			set;
		}

		public bool HasChanged
		{
			get;
			set;
		}

		public bool UsedLast
		{
			get;
			set;
		}
	}
}

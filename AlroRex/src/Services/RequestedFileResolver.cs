/*
 * Sorts requested file names into available content files that exist on disk and names that cannot
 * be served. Names are deduplicated and compared ignoring case. A name is missing when no entry
 * matches it or the matched path fails the existence check.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace AlroRex.Services
{
	internal sealed class AvailableContentFile
	{
		public string FileName { get; set; }
		public string FilePath { get; set; }
		public string FileRoot { get; set; }
	}

	internal sealed class RequestedFileResolution
	{
		public IReadOnlyList<AvailableContentFile> ResolvedFiles { get; set; }
		public IReadOnlyList<string> MissingFileNames { get; set; }

		public bool HasMissingFiles => MissingFileNames != null && MissingFileNames.Count > 0;
	}

	internal static class RequestedFileResolver
	{
		public static RequestedFileResolution Resolve(
			IEnumerable<string> requestedFileNames,
			IEnumerable<AvailableContentFile> availableFiles,
			Func<string, bool> fileExists = null)
		{
			// The existence check defaults to File.Exists and can be replaced by any predicate
			// over the path.
			Func<string, bool> fileChecker = fileExists ?? File.Exists;

			var availableFileList = availableFiles?.ToList() ?? new List<AvailableContentFile>();
			var resolvedFiles = new List<AvailableContentFile>();
			var missingFileNames = new List<string>();

			// "a.txt" and "A.TXT" collapse to one request under the first spelling; a null request
			// list yields empty results.
			var requestedNames = requestedFileNames?.Distinct(StringComparer.OrdinalIgnoreCase) ?? Enumerable.Empty<string>();
			foreach (string requestedName in requestedNames)
			{
				// The first entry with a matching name wins, and null entries are skipped.
				AvailableContentFile matchedAvailableFile = availableFileList.FirstOrDefault(
					f => string.Equals(f?.FileName, requestedName, StringComparison.OrdinalIgnoreCase));

				if (matchedAvailableFile == null || !fileChecker(matchedAvailableFile.FilePath))
				{
					// The requested spelling is recorded, not the available entry's.
					missingFileNames.Add(requestedName);
					continue;
				}

				resolvedFiles.Add(matchedAvailableFile);
			}

			return new RequestedFileResolution
			{
				ResolvedFiles = resolvedFiles,
				MissingFileNames = missingFileNames
			};
		}
	}
}

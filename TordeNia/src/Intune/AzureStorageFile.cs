/*
 * Describes one file bound for an Azure Storage URL: the URL with its expiry, the local path, and
 * the app, content version and file ids it belongs to. Path, app id and content version id are
 * fixed at construction, while URL, expiry and file id stay settable.
 */
using System;

namespace TordeNia.Intune
{
	public class AzureStorageFile
	{
		public AzureStorageFile(string azureStorageUri, DateTime urlExpirationDateTime, string filePath, string appId, string contentVersionId, string fileId)
		{
			AzureStorageUrl = azureStorageUri;
			UrlExpirationDateTime = urlExpirationDateTime;
			FilePath = filePath;
			AppId = appId;
			ContentVersionId = contentVersionId;
			FileId = fileId;
		}

		public string AzureStorageUrl { get; set; }

		public DateTime UrlExpirationDateTime { get; set; }

		public string FileId { get; set; }

		public string ContentVersionId { get; private set; }

		public string AppId { get; private set; }

		public string FilePath { get; private set; }
	}
}

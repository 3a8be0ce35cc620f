using AlroRex.Cloud.Api.StorageUpload;
using System.CodeDom.Compiler;
using Newtonsoft.Json;

namespace AlroRex.Cloud.Api.Migration
{
  [GeneratedCode("NJsonSchema", "13.18.2.0 (NJsonSchema v10.8.0.0 (Newtonsoft.Json v11.0.0.0))")]
  public class MigrationFiles
	{
		[JsonProperty("sha256Hash", Required=Required.Default, NullValueHandling=NullValueHandling.Ignore)]
		public string Sha256Hash { get; set; }
		[JsonProperty("fileName", Required=Required.Default, NullValueHandling=NullValueHandling.Ignore)]
		public string FileName { get; set; }
		[JsonProperty("fileType", Required=Required.DisallowNull, NullValueHandling=NullValueHandling.Ignore)]
		public UpdateFileType FileType { get; set; }
		[JsonProperty("fileSize", Required=Required.DisallowNull, NullValueHandling=NullValueHandling.Ignore)]
		public long FileSize { get; set; }
	}
}

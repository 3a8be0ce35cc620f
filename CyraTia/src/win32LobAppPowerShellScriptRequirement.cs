/*
 * Describes a PowerShell script requirement for a Win32 app in the shape Graph expects, with enums
 * written as their names. The parameterless constructor only sets the type tag. The filename
 * constructor also loads a script and stores it Base64-encoded in scriptContent.
 */
using System.IO;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace CyraTia
{
	public class win32LobAppPowerShellScriptRequirement : Win32LobAppRequirement
	{
		[JsonConverter(typeof(StringEnumConverter))]
		public enum RunAsAccountType
		{
			system,
			user
		}

		[JsonConverter(typeof(StringEnumConverter))]
		public enum Win32LobAppPowerShellScriptDetectionType
		{
			notConfigured,
			/// <summary>
			/// The @ prefix escapes C# keywords, so with StringEnumConverter these serialize as
			/// "string", "float" and "boolean".
			/// </summary>
			@string,
			dateTime,
			integer,
			@float,
			version,
			@boolean
		}

		[JsonProperty(PropertyName = "@odata.type")]
		public string odatatype { get; set; }

		/// <summary>
		/// Include makes false, 0 or the first enum member still be written, even when the
		/// serializer is set to skip default values.
		/// </summary>
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool enforceSignatureCheck { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool runAs32Bit { get; set; }

		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public RunAsAccountType runAsAccount { get; set; }

		/// <summary>
		/// https://docs.microsoft.com/en-us/graph/hybrid-rest-beta/resources/intune-apps-win32lobAppPowerShellScriptRequirement#properties
		/// </summary>
		public string displayName { get; set; } = string.Empty;

		/// <summary>
		/// https://docs.microsoft.com/en-us/graph/hybrid-rest-beta/resources/intune-apps-win32lobAppPowerShellScriptRequirement#properties
		/// </summary>
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public Win32LobAppPowerShellScriptDetectionType detectionType { get; set; }

		/// <summary>
		/// https://docs.microsoft.com/en-us/graph/hybrid-rest-beta/resources/intune-apps-win32lobAppPowerShellScriptRequirement#properties
		/// </summary>
		public string scriptContent { get; set; } = string.Empty;

		public win32LobAppPowerShellScriptRequirement() // Required for deserialization of object
		{
			this.odatatype = "#microsoft.graph.win32LobAppPowerShellScriptRequirement";
		}

		public win32LobAppPowerShellScriptRequirement(string filename)
			: this()
		{
			const int codepage = 1252; // Windows-1252 is the closest to ANSI

			// Encode to Base64, then elaborate:
			// https://docs.microsoft.com/en-us/graph/hybrid-rest-beta/resources/intune-devices-devicehealthscript-create#properties
			// https://stackoverflow.com/questions/57316209/powershell-script-upload-using-postman-as-base64-encoding
			using (StreamReader reader = new StreamReader(filename, Encoding.GetEncoding(codepage)))
			{
				var text = reader.ReadToEnd();
				// The text is turned back into bytes with the same code page, so the Base64
				// carries single-byte characters rather than UTF-16. StreamReader still honours a
				// byte order mark, so a file that has one is decoded by that mark before being
				// re-encoded as code page 1252.
				this.scriptContent = System.Convert.ToBase64String(Encoding.GetEncoding(codepage).GetBytes(text));
			}
		}
	}
}

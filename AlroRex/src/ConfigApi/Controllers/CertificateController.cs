/*
 * Serves HTTP endpoints under api/certificate that list, look up, validate, import, create and
 * export certificates, and hands every store and cryptographic operation to the static
 * CertManager. Each action passes a lambda and an error message to the base controller's
 * ExecuteServiceMethodAsync and returns whatever result comes back. Read endpoints turn each
 * X509Certificate2 into a DTO through MapToDto or MapToDtoWithValidation, which ask CertManager
 * about code-signing usage, public key text, Trusted Publisher and Root membership, and
 * self-signed status. Import and create endpoints catch their own exceptions and report failure as
 * a 200 response whose CertificateImportResultDto has Success false, while export maps failure to
 * 404 or 500.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.Certificate;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using CylaTra;
using velveren.Logger.Extensions;
using VelverenLogger = AlroRex.Factories.ILoggerFactory;

namespace AlroRex.ConfigApi.Controllers
{
	/// <summary>
	///     Controller for managing certificates used for WSUS package signing
	/// </summary>
	public class CertificateController : VelverenApiController
	{
		#region "Constructors"

		/// <summary>
		/// The base controller receives the token of the supplied source, so cancelling that source
		/// is seen as cancellation by this controller; the logger is created under the name
		/// "CertificateController".
		/// </summary>
		public CertificateController(IEventAggregator eventAggregator, VelverenLogger loggerFactory,
			System.Threading.CancellationTokenSource cancellationTokenSource)
			: base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance("CertificateController"))
		{
		}

		/// <summary>
		/// Route attributes need compile-time constants, so this must stay const for the
		/// interpolated routes below to compile.
		/// </summary>
		private const string _baseRoute = "api/certificate";
		#endregion

		#region GET METHODS


		/// <summary>
		///     Gets all certificates from the local store
		/// </summary>
		[HttpGet]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateRead, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/all")]
		public async Task<IHttpActionResult> GetAllCertificatesAsync()
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				// Each item carries both the certificate and the store it came from, and the store
				// name is passed through so the DTO shows where it was found.
				var certificates = CertManager.GetCertificatesFromWindowsStores();
				// MapToDto makes several CertManager calls per certificate, so the cost of this
				// endpoint grows with the number of certificates in the stores.
				var certDtos = certificates
					.Select(c => MapToDto(c.Certificate, c.StoreName))
					.ToList();

				return Ok(certDtos);
			}, "Error getting all certificates");

			return actionResult;
		}

		/// <summary>
		///     Gets all code signing certificates from the local store
		/// </summary>
		[HttpGet]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateRead, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/codesigning")]
		public async Task<IHttpActionResult> GetCodeSigningCertificatesAsync()
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				var certificates = CertManager.GetCodeSigningCertificatesFromWindowsStores();
				var certDtos = certificates
					.Select(c => MapToDto(c.Certificate, c.StoreName))
					.ToList();

				return Ok(certDtos);
			}, "Error getting code signing certificates");

			return actionResult;
		}
		/// <summary>
		///     Gets the latest code signing certificate from the local store
		/// </summary>
		[HttpGet]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateRead, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/codesigning/latest")]
		public async Task<IHttpActionResult> GetLatestCodeSigningCertificateAsync()
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				var certificate = CertManager.GetLatestCodeSigningCertificateFromWindowsStores();
				// No code signing certificate is not treated as an error here.
				if (certificate == null)
				{
					// The cast gives the generic Ok a concrete type to infer, and the client gets
					// 200 with a null body rather than 404.
					return Ok((CertificateDto)null);
				}
				var dto = MapToDto(certificate.Certificate, certificate.StoreName);
				return Ok(dto);
			}, "Error getting the latest code signing certificate");

			return actionResult;
		}

		/// <summary>
		///     Gets a certificate from the given certificate store
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/get")]
		[AllowReadOnlyUiSession]
		public async Task<IHttpActionResult> GetCertificateAsync([FromBody] CertificateRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				// The null-conditional covers both a missing body and a blank thumbprint, so
				// either one yields 400 instead of a null reference.
				if (string.IsNullOrWhiteSpace(request?.Thumbprint))
				{
					return BadRequest("Thumbprint is required");
				}

				// A blank or whitespace store name falls back to "My", the personal store; the
				// same default is used by the other thumbprint lookups and by export.
				var storeName = string.IsNullOrWhiteSpace(request.StoreName) ? "My" : request.StoreName;

				var certificate = CertManager.GetCertificate(request.Thumbprint, storeName);
				// A thumbprint absent from the chosen store gives 404, not an empty 200.
				if (certificate == null)
				{
					return NotFound();
				}

				var certificateDto = MapToDto(certificate, storeName);
				return Ok(certificateDto);
			}, "Error getting certificate");

			return actionResult;
		}

		/// <summary>
		///     Gets a certificate with full validation information
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/getwithvalidation")]
		[AllowReadOnlyUiSession]
		public async Task<IHttpActionResult> GetCertificateWithValidationAsync([FromBody] CertificateRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				if (string.IsNullOrWhiteSpace(request?.Thumbprint))
				{
					return BadRequest("Thumbprint is required");
				}

				var storeName = string.IsNullOrWhiteSpace(request.StoreName) ? "My" : request.StoreName;

				var certificate = CertManager.GetCertificate(request.Thumbprint, storeName);
				if (certificate == null)
				{
					return NotFound();
				}

				// Unlike GetCertificateAsync, this runs a full VerifyCertificate pass and computes
				// expiry days, so it costs more per call.
				var certificateDto = MapToDtoWithValidation(certificate, storeName);
				return Ok(certificateDto);
			}, "Error getting certificate with validation");

			return actionResult;
		}

		/// <summary>
		///     Validates a certificate and returns detailed validation results
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/validate")]
		[AllowReadOnlyUiSession]
		public async Task<IHttpActionResult> ValidateCertificateAsync([FromBody] CertificateRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				if (string.IsNullOrWhiteSpace(request?.Thumbprint))
				{
					return BadRequest("Thumbprint is required");
				}

				var storeName = string.IsNullOrWhiteSpace(request.StoreName) ? "My" : request.StoreName;

				var certificate = CertManager.GetCertificate(request.Thumbprint, storeName);
				if (certificate == null)
				{
					return NotFound();
				}

				// Only the verification outcome is returned; none of the descriptive fields that
				// the DTO mappers build are included.
				var verificationResult = CertManager.VerifyCertificate(certificate);

				// A null error list is replaced with an empty one so clients always receive an
				// array.
				var validationResult = new CertificateValidationResultDto
				{
					IsValid = verificationResult.IsValid,
					Errors = verificationResult.Errors ?? new List<string>()
				};

				return Ok(validationResult);
			}, "Error validating certificate");

			return actionResult;
		}

		/// <summary>
		///     Gets the current configured WSUS code signing certificate
		/// </summary>
		[HttpGet]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateRead, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/wsus")]
		public async Task<IHttpActionResult> GetWsusCodeSigningCertificateAsync()
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				// The certificate comes from the WSUS configuration, not from a thumbprint lookup,
				// so no request body is needed.
				var certificate = CertManager.GetCodeSigningCertificateFromWsus();
				if (certificate == null)
				{
					return Ok((CertificateWithValidationDto)null);
				}

				// "WSUS" is only a display label for the DTO's StoreName, not a Windows store name
				// that CertManager could open.
				var certificateDto = MapToDtoWithValidation(certificate, "WSUS");
				return Ok(certificateDto);
			}, "Error getting WSUS code signing certificate");

			return actionResult;
		}

		#endregion

		#region POST METHODS


		/// <summary>
		///     Imports a certificate into the WSUS role's certificate store
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/import")]
		public async Task<IHttpActionResult> ImportCertificateIntoWsusAsync([FromBody] CertificateImportRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				// Checks run in order body, content, password, and the first one that fails
				// decides the 400 message.
				if (request == null)
				{
					return BadRequest("Request body is required");
				}

				if (string.IsNullOrWhiteSpace(request.PfxFileContent))
				{
					return BadRequest("PFX file content is required");
				}

				if (string.IsNullOrWhiteSpace(request.Password))
				{
					return BadRequest("Password is required");
				}

				var result = new CertificateImportResultDto();

				// An invalid base64 string makes FromBase64String throw FormatException, which is
				// not cryptographic and so lands in the general catch with the generic failure
				// message.
				try
				{
					// Decode the base64 file content
					var pfxFileBytes = System.Convert.FromBase64String(request.PfxFileContent);

					// Save the PFX file to a temporary location (with proper extension for validation)
					using (var tempFile = new DisposableFile(".pfx"))
					{
						// The bytes must be on disk because both CheckCertificateValidity and
						// ImportCertificateIntoWsus take a file path, and the using block removes
						// the file after either the early return or a successful import.
						System.IO.File.WriteAllBytes(tempFile.FullName, pfxFileBytes);

						// Validate the certificate
						Logger.LogInformation($"Validating certificate from file: {request.FileName}");
						// A result of None means every check passed; any other value stops the
						// import before WSUS is touched.
						var validationResult = CertManager.CheckCertificateValidity(tempFile.FullName, request.Password);

						if (validationResult != CertManager.CertVerificationFailedReasons.None)
						{
							// Underscores in the enum name become spaces for display, so a value
							// named A_B reads as "A B".
							var validationMessage = validationResult.ToString().Replace("_", " ");
							Logger.LogWarning($"Certificate validation failed: {validationMessage}");

							result.Success = false;
							result.Message = "Certificate validation failed";
							result.ValidationMessage = validationMessage;
							result.ErrorDetails = $"The certificate is not suitable for use:\n\n{validationMessage}\n\nPlease check the RallaTix.log for more details.";

							// Validation failure is reported as 200 with Success false, so clients
							// must inspect Success rather than the HTTP status.
							return Ok(result);
						}

						Logger.LogInformation("Certificate validation successful. Importing into WSUS...");

						// Import the certificate into WSUS
						CertManager.ImportCertificateIntoWsus(tempFile.FullName, request.Password);

						Logger.LogInformation("Certificate imported successfully");

						result.Success = true;
						result.Message = "The certificate was imported successfully into WSUS. The certificate has been added to the Trusted Publisher and Trusted Root Certificate Authorities stores.";
					}

					// Reached only after a successful import, by which point the temporary file
					// has been disposed.
					return Ok(result);
				}
				catch (System.Security.Cryptography.CryptographicException cryptoEx)
				{
					// This catch must come before the general Exception catch, which would
					// otherwise make it unreachable and fail to compile; a wrong PFX password
					// typically shows up here.
					Logger.LogException($"Cryptographic error during certificate import", cryptoEx);

					result.Success = false;
					result.Message = "Failed to import the certificate. The password may be incorrect.";
					result.ErrorDetails = cryptoEx.Message;

					return Ok(result);
				}
				catch (Exception ex)
				{
					Logger.LogException($"Error during certificate import", ex);

					result.Success = false;
					result.Message = "Failed to import the certificate.";
					// The exception message goes back to the caller along with a pointer to the
					// service log.
					result.ErrorDetails = $"{ex.Message}\n\nPlease check the RallaTix.log for more details.";

					return Ok(result);
				}
			}, "Error importing certificate into WSUS");

			return actionResult;
		}

		/// <summary>
		///     Creates a new self-signed certificate and imports it into WSUS store
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/createselfsigned")]
		public async Task<IHttpActionResult> CreateSelfSignedCertificateAsync([FromBody] CreateSelfSignedCertificateRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				if (request == null)
				{
					return BadRequest("Request body is required");
				}

				if (string.IsNullOrWhiteSpace(request.Subject))
				{
					return BadRequest("Subject is required");
				}

				// Zero or negative lifetimes are rejected, so 0 fails and 1 is the smallest
				// accepted value.
				if (request.LifetimeInYears <= 0)
				{
					return BadRequest("Lifetime must be greater than 0");
				}

				// Keys under 2048 bits are refused, so 1024 gives 400 while 2048 passes; there is
				// no upper bound here.
				if (request.KeyLength < 2048)
				{
					return BadRequest("Key length must be at least 2048 bits");
				}

				var result = new CertificateImportResultDto();

				try
				{
					// The request is logged before creation so that a later failure can be matched
					// to its parameters.
					Logger.LogInformation($"Creating self-signed certificate with subject '{request.Subject}', lifetime {request.LifetimeInYears} years, key length {request.KeyLength} bits");

					// Use default friendly name if not provided
					string friendlyName = string.IsNullOrWhiteSpace(request.FriendlyName)
						? "RallaTix Publishing Service"
						: request.FriendlyName;

					// Create and import the certificate using the existing CertManager method
					CertManager.UseSelfSignedCertificate(request.Subject, friendlyName, request.LifetimeInYears, request.KeyLength);

					// Reached only if UseSelfSignedCertificate returned without throwing, which is
					// the only success signal this code checks.
					Logger.LogInformation("Self-signed certificate created and imported successfully");

					result.Success = true;
					result.Message = "The certificate was created successfully and imported into WSUS. The certificate has been added to the Trusted Publisher and Trusted Root Certificate Authorities stores.";

					return Ok(result);
				}
				catch (Exception ex)
				{
					Logger.LogException($"Error creating self-signed certificate", ex);

					result.Success = false;
					result.Message = "Failed to create the self-signed certificate.";
					result.ErrorDetails = $"{ex.Message}\n\nPlease check the RallaTix.log for more details.";

					// Any exception, including one from CertManager's store work, becomes a 200
					// response with Success false rather than an error status.
					return Ok(result);
				}
			}, "Error creating self-signed certificate");

			return actionResult;
		}

		/// <summary>
		///     Creates the default non-exportable WSUS self-signed certificate and imports it into WSUS
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/createdefault")]
		public async Task<IHttpActionResult> CreateDefaultWsusCertificateAsync()
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				var result = new CertificateImportResultDto();

				try
				{
					Logger.LogInformation("Creating default WSUS self-signed certificate (non-exportable)");

					// Takes no parameters, so subject, lifetime and key settings come entirely
					// from CertManager.
					CertManager.SetSigningCertificateDefault();

					Logger.LogInformation("Default WSUS certificate created and imported successfully");

					result.Success = true;
					result.Message = "The default WSUS certificate was created successfully and imported into WSUS. The certificate has been added to the Trusted Publisher and Trusted Root Certificate Authorities stores.";

					return Ok(result);
				}
				catch (Exception ex)
				{
					Logger.LogException($"Error creating default WSUS certificate", ex);

					result.Success = false;
					result.Message = "Failed to create the default WSUS certificate.";
					result.ErrorDetails = $"{ex.Message}\n\nPlease check the RallaTix.log for more details.";

					// Failures follow the same 200-with-Success-false shape as the other create
					// and import endpoints.
					return Ok(result);
				}
			}, "Error creating default WSUS certificate");

			return actionResult;
		}

		/// <summary>
		///     Exports an X509 certificate as a Base64 string and an export filepath
		/// </summary>
		[HttpPost]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.CertificateWrite)]
		[Route($"{_baseRoute}/export")]
		public async Task<IHttpActionResult> ExportCertificate([FromBody] CertificateExportRequestDto request)
		{
			var actionResult = await ExecuteServiceMethodAsync(async () =>
			{
				if (request == null)
				{
					return BadRequest("Export request cannot be null");
				}

				// IsNullOrEmpty is used here, unlike IsNullOrWhiteSpace elsewhere, so a thumbprint
				// of only spaces reaches CertManager.
				if (string.IsNullOrEmpty(request.Thumbprint))
				{
					return BadRequest("Certificate thumbprint is required");
				}

				// Use default store name if not provided
				var storeName = string.IsNullOrWhiteSpace(request.StoreName) ? "My" : request.StoreName;

				// CertManager reports failure through Success and ErrorMessage instead of
				// throwing, which is why the result is checked before mapping.
				var result = CertManager.ExportCertificate(request.Thumbprint, storeName);

				// The status code is chosen from the message text: one containing "not found"
				// gives 404, anything else gives 500.
				if (!result.Success)
				{
					// Check if it's a "not found" error
					if (result.ErrorMessage.Contains("not found"))
					{
						// string.Contains is ordinal and case-sensitive, so a message saying "Not
						// Found" would fall through to the 500 branch.
						return Content(HttpStatusCode.NotFound, new CertificateExportResultDto
						{
							Success = false,
							ErrorMessage = result.ErrorMessage
						});
					}

					return Content(HttpStatusCode.InternalServerError, new CertificateExportResultDto
					{
						Success = false,
						ErrorMessage = result.ErrorMessage
					});
				}

				// Build response DTO
				var resultDto = new CertificateExportResultDto
				{
					Success = true,
					CertificateData = result.CertificateData,
					ContentType = result.ContentType,
					FileName = result.FileName
				};

				// CertificateData, ContentType and FileName are copied as given; this method does
				// no encoding of its own.
				return Ok(resultDto);
			}, "Error exporting certificate");

			return actionResult;
		}
		#endregion

		#region HELPER METHODS

		/// <summary>
		///     Maps an X509Certificate2 to a CertificateDto
		/// </summary>
		private CertificateDto MapToDto(X509Certificate2 certificate, string storeName)
		{
			// FriendlyName is never null in the DTO, and Usage is either "Code Signing" or empty,
			// with no other usages reported.
			return new CertificateDto
			{
				Thumbprint = certificate.Thumbprint,
				Subject = certificate.Subject,
				Issuer = certificate.Issuer,
				NotBefore = certificate.NotBefore,
				NotAfter = certificate.NotAfter,
				FriendlyName = certificate.FriendlyName ?? string.Empty,
				StoreName = storeName,
				HasPrivateKey = certificate.HasPrivateKey,
				Usage = CertManager.IsCodeSigning(certificate) ? "Code Signing" : string.Empty,
				PublicKeyInfo = CertManager.GetCertPublicKey(certificate),
				IsInTrustedPublisher = CertManager.IsInCertStore(certificate, StoreName.TrustedPublisher),
				IsInRootAuthority = CertManager.IsInCertStore(certificate, StoreName.Root),
				IsSelfSigned = CertManager.IsSelfSigned(certificate)
			};
		}

		/// <summary>
		///     Maps an X509Certificate2 to a CertificateWithValidationDto
		/// </summary>
		private CertificateWithValidationDto MapToDtoWithValidation(X509Certificate2 certificate, string storeName)
		{
			// Get the validation status by calling VerifyCertificate
			var verificationResult = CertManager.VerifyCertificate(certificate);

			// Check expiration
			var daysUntilExpiration = (certificate.NotAfter - DateTime.UtcNow).Days;

			// Days is the whole-day part of the TimeSpan, truncated toward zero: 29 days 23 hours
			// gives 29 and counts as expiring soon, 30 days 5 hours gives 30 and does not, and an
			// expired certificate gives a negative count that also sets IsExpiringSoon.
			return new CertificateWithValidationDto
			{
				Thumbprint = certificate.Thumbprint,
				Subject = certificate.Subject,
				Issuer = certificate.Issuer,
				NotBefore = certificate.NotBefore,
				NotAfter = certificate.NotAfter,
				FriendlyName = certificate.FriendlyName ?? string.Empty,
				StoreName = storeName,
				HasPrivateKey = certificate.HasPrivateKey,
				Usage = CertManager.IsCodeSigning(certificate) ? "Code Signing" : string.Empty,
				PublicKeyInfo = CertManager.GetCertPublicKey(certificate),
				IsInTrustedPublisher = CertManager.IsInCertStore(certificate, StoreName.TrustedPublisher),
				IsInRootAuthority = CertManager.IsInCertStore(certificate, StoreName.Root),
				IsSelfSigned = CertManager.IsSelfSigned(certificate),
				IsValid = verificationResult.IsValid,
				ValidationErrors = verificationResult.Errors ?? new List<string>(),
				IsExpiringSoon = daysUntilExpiration < 30,
				DaysUntilExpiration = daysUntilExpiration
			};
		}

		#endregion
	}
}

using AlroRex.Audit;
using AlroRex.Events;
using System;
using System.Diagnostics;
using System.Net.Http;

namespace AlroRex.ConfigApi.Server
{
    public sealed partial class AuditDelegatingHandler
    {
        /// <summary>
        /// Records one audit entry for a request that changed state or was refused: a denial (401/403,
        /// except the first leg of a Negotiate handshake) as a failure, attributed to the actor a
        /// filter stored under <see cref="DeniedActorKey"/>; a write (POST/PUT/PATCH/DELETE) with its
        /// outcome, unless the action recorded its own entry (<see cref="AuditRecordedKey"/>), it is a
        /// settings write (audited with its changes by the settings service) or a successful internal
        /// call of the UI. Never throws: a failure to record goes to the host event log.
        /// </summary>
        private void TryRecordGenericAudit(HttpRequestMessage request, HttpResponseMessage response, string correlationId)
        {
            try
            {
                if (_auditService == null || request == null || request.Properties.ContainsKey(AuditRecordedKey))
                {
                    return;
                }

                var path = request.RequestUri?.AbsolutePath;
                var principal = ResolvePrincipal(request);
                var isAuthenticated = principal?.Identity?.IsAuthenticated == true;
                var summary = $"{request.Method?.Method} {path} -> {(response != null ? ((int)response.StatusCode).ToString() : "(no response)")}";

                if (IsAuthorizationFailure(response))
                {
                    if (IsNegotiateChallengeLeg(request, response, isAuthenticated))
                    {
                        return;
                    }

                    var deniedActor = request.Properties.TryGetValue(DeniedActorKey, out var stored) ? stored as string : null;
                    _auditService.Record(new AuditRecord("ConfigApiAccessDenied", string.IsNullOrWhiteSpace(deniedActor) ? principal?.Identity?.Name : deniedActor,
                        VelverenEventIds.GenericMutationAudited, AuditOutcome.Failure, "ConfigApi", path, correlationId, summary));
                    return;
                }

                var succeeded = response != null && response.IsSuccessStatusCode;
                if (!IsMutating(request.Method) || IsCoreSettingsWrite(path) || (succeeded && IsSuccessfulInternalMutationSkipped(path)))
                {
                    return;
                }

                _auditService.Record(new AuditRecord("ConfigApiRequest", principal?.Identity?.Name,
                    VelverenEventIds.GenericMutationAudited, succeeded ? AuditOutcome.Success : AuditOutcome.Failure, "ConfigApi", path, correlationId, summary));
            }
            catch (Exception ex)
            {
                _writeHostEvent($"The audit entry of a Config API request could not be recorded: {ex.Message}", EventLogEntryType.Warning, VelverenEventIds.GenericMutationAudited);
            }
        }
    }
}

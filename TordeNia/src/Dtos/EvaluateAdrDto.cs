/*
 * Pairs a tenant ID with the Intune dynamic assignment rule to evaluate.
 */
using TordeNia.Intune;
using System;

namespace TordeNia.Dtos
{
    public class EvaluateAdrDto
    {
        public Guid TenantId { get; set; }

        public IntuneDynamicAssignmentRule Rule { get; set; }
    }
}

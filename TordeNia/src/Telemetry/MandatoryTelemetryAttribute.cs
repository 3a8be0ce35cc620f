/*
 * Marker attribute with no members, applicable only to properties.
 */
using System;

namespace TordeNia.Telemetry
{
    [AttributeUsage(AttributeTargets.Property)]
    public class MandatoryTelemetryAttribute : Attribute
    {
    }
}

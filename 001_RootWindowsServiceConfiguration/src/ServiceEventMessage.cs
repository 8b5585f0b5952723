/*
 * Defines severity levels and the event record that ServiceHealthStore appends to its health file,
 * collapsing repeats.
 */
using System;

namespace RootWindowsService.Configuration;

public enum ServiceMessageLevel
{
    Information,
    Warning,
    Error,
    Critical
}

public sealed class ServiceEventMessage
{
    /// <summary>
    /// Each new instance gets a 32-hex-digit id. Deserialization replaces it and the timestamps
    /// when the JSON has them.
    /// </summary>
    public string Id { get; set; } = Guid.NewGuid().ToString("N");

    public DateTimeOffset FirstOccurredAt { get; set; } = DateTimeOffset.UtcNow;

    public DateTimeOffset LastOccurredAt { get; set; } = DateTimeOffset.UtcNow;

    public ServiceMessageLevel Level { get; set; }

    public string Code { get; set; } = string.Empty;

    public string Message { get; set; } = string.Empty;

    public string TechnicalDetails { get; set; } = string.Empty;

    /// <summary>
    /// Starts at 1, and Report adds one for each collapsed repeat.
    /// </summary>
    public int OccurrenceCount { get; set; } = 1;
}

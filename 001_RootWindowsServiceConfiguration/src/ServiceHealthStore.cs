/*
 * Keeps a readable JSON health file for the service. Report records warnings and failures as
 * events, and MarkHealthy records a successful poll. Each of Load, Report and MarkHealthy does its
 * whole read-modify-write under one static lock, so calls in the same process cannot interleave
 * and lose an update. Writes go to a temporary file that replaces the target, and the result is
 * given read access for all users through SecureFileAccess.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.Json;

namespace RootWindowsService.Configuration;

public sealed class ServiceHealthDocument
{
    public int SchemaVersion { get; set; } = 1;

    public DateTimeOffset UpdatedAt { get; set; } = DateTimeOffset.UtcNow;

    public DateTimeOffset? LastSuccessfulPollAt { get; set; }

    /// <summary>
    /// Starting is kept until a warning, error, critical report or healthy mark changes it.
    /// Information reports leave it unchanged.
    /// </summary>
    public string State { get; set; } = "Starting";

    public string CurrentMessage { get; set; } = string.Empty;

    public int ConsecutiveFailures { get; set; }

    public int ActiveUserCount { get; set; }

    public int OrderCount { get; set; }

    public List<ServiceEventMessage> Events { get; set; } = [];
}

public static class ServiceHealthStore
{
    /// <summary>
    /// Both Report and MarkHealthy trim the event list back to this count after adding.
    /// </summary>
    private const int MaximumEvents = 200;

    public static readonly string DefaultFilePath = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "root",
        "WindowsService",
        "service-health.json");

    /// <summary>
    /// LoadUnsafe and SaveUnsafe take no lock of their own, so callers must hold this.
    /// </summary>
    private static readonly object Gate = new();

    private static readonly JsonSerializerOptions JsonOptions = new()
    {
        WriteIndented = true
    };

    public static ServiceHealthDocument Load(string? filePath = null)
    {
        filePath ??= DefaultFilePath;

        lock (Gate)
        {
            return LoadUnsafe(filePath);
        }
    }

    public static void Report(
        ServiceMessageLevel level,
        string code,
        string message,
        string? technicalDetails = null,
        string? filePath = null)
    {
        filePath ??= DefaultFilePath;

        lock (Gate)
        {
            var document = LoadUnsafe(filePath);
            var now = DateTimeOffset.UtcNow;

            // Collapse very recent repeats of an identical message into one
            // row.
            var existing = document.Events.LastOrDefault();

            // Only the newest event is compared, and the ten minutes count from its last
            // occurrence. Example: an Error at 10:00 repeated at 10:07 becomes one row with count
            // 2 and last time 10:07. A repeat at 10:18 is 11 minutes later, so it starts a new
            // row. Reports A, B, A make three rows.
            if (existing is not null
                && existing.Level == level
                && string.Equals(existing.Code, code, StringComparison.Ordinal)
                && string.Equals(existing.Message, message, StringComparison.Ordinal)
                && (now - existing.LastOccurredAt) <= TimeSpan.FromMinutes(10))
            {
                existing.LastOccurredAt = now;
                existing.OccurrenceCount++;

                // Blank details keep the previous details instead of erasing them.
                if (!string.IsNullOrWhiteSpace(technicalDetails))
                {
                    existing.TechnicalDetails = technicalDetails;
                }
            }
            else
            {
                document.Events.Add(new ServiceEventMessage
                {
                    Level = level,
                    Code = code,
                    Message = message,
                    TechnicalDetails = technicalDetails ?? string.Empty,
                    FirstOccurredAt = now,
                    LastOccurredAt = now
                });
            }

            if (document.Events.Count > MaximumEvents)
            {
                // Keeps the 200 most recently occurring events and restores oldest-first order.
                // With 201 events, the one with the earliest LastOccurredAt is dropped.
                document.Events = document.Events
                    .OrderByDescending(item => item.LastOccurredAt)
                    .Take(MaximumEvents)
                    .OrderBy(item => item.LastOccurredAt)
                    .ToList();
            }

            document.UpdatedAt = now;
            document.State = level switch
            {
                ServiceMessageLevel.Critical => "Critical",
                ServiceMessageLevel.Error => "Error",
                ServiceMessageLevel.Warning => "Warning",
                _ => document.State
            };

            // Every level, Information included, replaces the current message.
            document.CurrentMessage = message;

            // Warnings neither count as failures nor reset the counter. Only MarkHealthy resets
            // it.
            if (level is ServiceMessageLevel.Error
                or ServiceMessageLevel.Critical)
            {
                document.ConsecutiveFailures++;
            }

            SaveUnsafe(document, filePath);
        }
    }

    public static void MarkHealthy(
        int activeUserCount,
        int orderCount,
        string message,
        string? filePath = null)
    {
        filePath ??= DefaultFilePath;

        lock (Gate)
        {
            var document = LoadUnsafe(filePath);
            // A Warning state with no failure count does not produce a recovery event.
            var wasFailing = document.ConsecutiveFailures > 0
                || document.State is "Error" or "Critical";

            document.UpdatedAt = DateTimeOffset.UtcNow;
            document.LastSuccessfulPollAt = document.UpdatedAt;
            document.State = "Healthy";
            document.ConsecutiveFailures = 0;
            document.ActiveUserCount = activeUserCount;
            document.OrderCount = orderCount;
            document.CurrentMessage = message;

            if (wasFailing)
            {
                document.Events.Add(new ServiceEventMessage
                {
                    Level = ServiceMessageLevel.Information,
                    Code = "SERVICE_RECOVERED",
                    Message = message,
                    FirstOccurredAt = document.UpdatedAt,
                    LastOccurredAt = document.UpdatedAt
                });
            }

            if (document.Events.Count > MaximumEvents)
            {
                // Unlike Report, this trim keeps the last 200 in list order without sorting by
                // time.
                document.Events = document.Events
                    .TakeLast(MaximumEvents)
                    .ToList();
            }

            SaveUnsafe(document, filePath);
        }
    }

    private static ServiceHealthDocument LoadUnsafe(string filePath)
    {
        try
        {
            if (!File.Exists(filePath))
            {
                // A missing file or the JSON literal null gives a fresh document in the Starting
                // state.
                return new ServiceHealthDocument();
            }

            var json = File.ReadAllText(filePath, Encoding.UTF8);

            return JsonSerializer.Deserialize<ServiceHealthDocument>(json)
                   ?? new ServiceHealthDocument();
        }
        catch
        {
            // An unreadable or malformed file gives a Warning document with no events. The next
            // save writes over the old file with this document.
            return new ServiceHealthDocument
            {
                State = "Warning",
                CurrentMessage = "The service health file could not be read."
            };
        }
    }

    private static void SaveUnsafe(ServiceHealthDocument health, string filePath)
    {
        var directory = Path.GetDirectoryName(filePath);

        if (!string.IsNullOrWhiteSpace(directory))
        {
            Directory.CreateDirectory(directory);
        }

        var temporaryPath = filePath + ".tmp-" + Guid.NewGuid().ToString("N");

        File.WriteAllText(
            temporaryPath,
            JsonSerializer.Serialize(health, JsonOptions),
            Encoding.UTF8);

        // The service output ACL is applied to the final path after the move.
        File.Move(temporaryPath, filePath, overwrite: true);
        SecureFileAccess.ProtectServiceOutputFile(filePath);
    }
}

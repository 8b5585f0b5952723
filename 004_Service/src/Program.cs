/*
 * Runs the Worker as a Windows service; before the host is built, it sends unhandled exceptions
 * (as errors) and unobserved task faults (as warnings) to ServiceHealthStore.
 */
using RootWindowsService.Configuration;
using RootWindowsService.Service;

AppDomain.CurrentDomain.UnhandledException += (_, eventArgs) =>
    ServiceHealthStore.Report(
        ServiceMessageLevel.Error,
        "SERVICE_UNHANDLED_EXCEPTION",
        "The Windows service stopped because of an unhandled error.",
        (eventArgs.ExceptionObject as Exception)?.ToString() ?? Convert.ToString(eventArgs.ExceptionObject),
        null);

TaskScheduler.UnobservedTaskException += (_, eventArgs) =>
{
    ServiceHealthStore.Report(
        ServiceMessageLevel.Warning,
        "SERVICE_UNOBSERVED_TASK_EXCEPTION",
        "A background service operation failed.",
        eventArgs.Exception.ToString(),
        null);
    // Marks the fault as observed, so the runtime does not escalate it further.
    eventArgs.SetObserved();
};

var builder = Host.CreateApplicationBuilder(args);

builder.Services.AddWindowsService(options => options.ServiceName = "root Windows Service");
builder.Services.AddHostedService<Worker>();

await builder.Build().RunAsync();

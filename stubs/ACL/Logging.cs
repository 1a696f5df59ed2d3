// Stand-in for the maker's ACL.Logging: writes levelled lines to the trace listeners.
using System.Diagnostics;

namespace ACL.Logging;

public static class Log
{
    public static void Info(string message) => Trace.WriteLine(message, "info");

    public static void Warning(string message) => Trace.WriteLine(message, "warning");

    public static void Error(Exception ex, string message) => Trace.WriteLine($"{message}: {ex}", "error");
}

// Added: the add-in's logging and user-message helpers that its files call and nobody defines. Log lines go to the
// trace listeners and to teldavik.log in the temporary folder; messages to the user go through the host's TaskDialog.
using System;
using System.Diagnostics;
using System.IO;
using Autodesk.Revit.DB;

namespace teldavik
{
    /// <summary>
    /// Logging and user-message helpers. Log.Write, under a single lock, keeps the latest message,
    /// writes it to the trace listeners and appends it with a local timestamp to teldavik.log in
    /// the temporary folder. ErrorReporter.Report logs an ERROR line first and then shows a modal
    /// task dialog titled with the add-in's assembly name; Dialogs.ShowWarning does the same with
    /// the caller's title and a WARNING line. The other front classes forward to one of these,
    /// except Notifier.Notify, which only logs, and the exception and message builders, which only
    /// return text or an exception object.
    /// </summary>
    public static class Log
    {
        /// <summary>
        /// The lock makes the last_message update and the file append happen together, so lines
        /// from different threads neither interleave in the file nor leave LastMessage mismatched.
        /// </summary>
        private static readonly object gate = new object();
        /// <summary>
        /// This holds only the most recent line, which aw_data.aw_global_log_message reads back.
        /// </summary>
        private static string last_message = string.Empty;

        public static string FilePath => Path.Combine(Path.GetTempPath(), "teldavik.log");
        public static string LastMessage => last_message;

        public static void Write(string message)
        {
            lock (gate)
            {
                // A null message is stored and written as "", so callers may pass null.
                last_message = message ?? string.Empty;
                Trace.WriteLine(last_message);
                // The "s" format gives a sortable local time without a time zone. If the file is
                // locked or read-only, the line is dropped from the file but has already reached
                // Trace; any other exception propagates.
                try { File.AppendAllText(FilePath, DateTime.Now.ToString("s") + " " + last_message + Environment.NewLine); }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
        }

        public static void AddLogError(string source, string message)
        {
            // For example, AddLogError("AT", "x") writes "ERROR AT: x".
            Write("ERROR " + source + ": " + message);
        }
    }

    public static class ATLogger
    {
        public static void Error(string message) => Log.AddLogError("AT", message);
    }

    public static class ErrorLogger
    {
        /// <summary>
        /// The class is named in full because inside ErrorLogger the bare name Log would refer to
        /// this method, not to the logging class.
        /// </summary>
        public static void Log(string title, string message) => teldavik.Log.AddLogError(title, message);
        public static void LogStackSpace(string title, string stack) => teldavik.Log.AddLogError(title, stack);
        public static void j(string title, string message) => teldavik.Log.AddLogError(title, message);
    }

    public static class aw_log
    {
        public static void InitializeLogging()
        {
            Log.Write("teldavik " + typeof(aw_log).Assembly.GetName().Version);
        }

        public static void LogMessage(Document document)
        {
            // A null document still writes a line, "document: ", so the call never throws for want
            // of a document.
            Log.Write("document: " + (document == null ? "" : document.Title + " " + document.PathName));
        }
    }

    public static class aw_data
    {
        public static string aw_global_log_message() => Log.LastMessage;

        public static void LogMessage(string source, string message) => Log.Write(source + ": " + message);

        public static void LogMessage(Document document, string path) => Log.Write("document " + (document == null ? "" : document.Title) + ": " + path);
    }

    public static class ExceptionDescriber
    {
        /// <summary>
        /// For example, this gives "InvalidOperationException: text", and "" for null.
        /// </summary>
        public static string Describe(Exception ex) => ex == null ? string.Empty : ex.GetType().Name + ": " + ex.Message;
        public static string j(Exception ex) => Describe(ex);
        /// <summary>
        /// For an exception that was never thrown, StackTrace is null, so the result is the message
        /// followed by a newline only.
        /// </summary>
        public static string GetExceptionStackTrace(Exception ex) => ex == null ? string.Empty : ex.Message + Environment.NewLine + ex.StackTrace;
    }

    public static class ExceptionMessageFormatter
    {
        public static string GetExceptionStackTrace(Exception ex) => ExceptionDescriber.GetExceptionStackTrace(ex);
    }

    public static class StandardUtility
    {
        public static string GetExceptionMessage(Exception ex) => ex == null ? string.Empty : ex.Message;
    }

    public static class ErrorMessageBuilder
    {
        public static string Build(string title, string detail) => title + Environment.NewLine + detail;
        public static string j(string title, string detail) => Build(title, detail);
    }

    public static class ExceptionFactory
    {
        /// <summary>
        /// The exception is returned, not thrown; the caller has to throw it.
        /// </summary>
        public static Exception Create(string message) => new InvalidOperationException(message);
    }

    /// <summary>Messages shown to the user (through the host's task dialog) and logged.</summary>
    public static class ErrorReporter
    {
        public static void Report(string message)
        {
            Log.AddLogError("Report", message);
            // The message is logged before the dialog, so it is recorded even if the dialog cannot
            // be shown. TaskDialog.Show blocks until the user closes it.
            Autodesk.Revit.UI.TaskDialog.Show(typeof(ErrorReporter).Assembly.GetName().Name, message);
        }

        public static void Show(string message) => Report(message);
        public static void j(string message) => Report(message);
        public static void AdWindowsDialog(string message) => Report(message);
    }

    public static class Dialogs
    {
        public static void ShowWarning(string title, string message)
        {
            Log.Write("WARNING " + title + ": " + message);
            Autodesk.Revit.UI.TaskDialog.Show(title, message);
        }
    }

    public static class Common_debug
    {
        public static void Show(string message) => ErrorReporter.Report(message);
    }

    public static class HtmlHelper
    {
        /// <summary>
        /// Only the exact text "&lt;br&gt;" becomes a newline; "&lt;br/&gt;" and any other tags
        /// reach the dialog unchanged.
        /// </summary>
        public static void ShowError(string html) => ErrorReporter.Report(html.Replace("<br>", Environment.NewLine));
    }

    public static class Notifier
    {
        public static void Show(string message) => ErrorReporter.Report(message);
        /// <summary>
        /// Unlike Show, this never opens a dialog.
        /// </summary>
        public static void Notify(string message) => Log.Write("NOTIFY " + message);
    }

    public static class Aw_Balloon
    {
        /// <summary>
        /// This opens a modal task dialog plus a WARNING log line, through Dialogs.ShowWarning.
        /// </summary>
        public static void ShowBalloon(string title, string message) => Dialogs.ShowWarning(title, message);
    }

    public static partial class AW_Functions
    {
        public static void InformUser(string message) => ErrorReporter.Report(message);
        public static void AW_log_write(string title, string message) => Log.AddLogError(title, message);
    }

    public static partial class GlobalFunctions
    {
        public static void ShowErrorMessageBox(string message) => ErrorReporter.Report(message);
    }
}

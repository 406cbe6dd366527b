/*
 * Records otherwise unhandled exceptions to "error.log" in the current directory. Register
 * attaches one handler to the AppDomain's unhandled-exception event and one to the task
 * scheduler's unobserved-exception event, and both format an entry through LogException. Each call
 * to Register adds another pair of handlers, so calling it twice writes every entry twice.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;

internal static class GlobalExceptionHandlers
{
    public static void Register()
    {
        AppDomain.CurrentDomain.UnhandledException += (s, e) =>
        {
            // ExceptionObject is not always an Exception; then ex is null and only the time and
            // source are written.
            var ex = e.ExceptionObject as Exception;
            LogException("AppDomain.UnhandledException", ex);
        };

        TaskScheduler.UnobservedTaskException += (s, e) =>
        {
            LogException("TaskScheduler.UnobservedTaskException", e.Exception);
            // Marks the exception as handled so it is not escalated after logging.
            e.SetObserved();
        };
    }

    private static void LogException(string source, Exception ex)
    {
        try
        {
            var sb = new StringBuilder();
            sb.AppendLine("========================================");
            sb.AppendLine("Time: "   + DateTime.Now.ToString("O"));
            sb.AppendLine("Source: " + source);

            if (ex != null)
            {
                sb.AppendLine("Exception:");
                sb.AppendLine(ex.ToString());

                // The file name is added separately, both for the top exception and for each inner
                // one.
                if (ex is FileNotFoundException fnf)
                {
                    sb.AppendLine("Missing file: " + fnf.FileName);
                }

                // Walk the full inner exception chain
                var inner = ex.InnerException;
                while (inner != null)
                {
                    sb.AppendLine("---- InnerException ----");
                    sb.AppendLine(inner.ToString());

                    if (inner is FileNotFoundException innerFnf)
                    {
                        sb.AppendLine("Missing file: " + innerFnf.FileName);
                    }

                    inner = inner.InnerException;
                }
            }

            // Appends to the file, creating it if absent; a relative path depends on the process's
            // current directory.
            File.AppendAllText("error.log", sb.ToString());
        }
        catch
        {
            // Never let logging crash the process
        }
    }
}

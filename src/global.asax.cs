/*
 * Application-wide event handlers in which only the error handler does any work. It appends each
 * unhandled request error, with the request path and the exception text, as one timestamped line
 * to a log file that is named by date.
 */
using System;
using System.IO;
using System.Web;
using System.Web.Security;
using System.Web.SessionState;

namespace MMS
{
    public class Global : System.Web.HttpApplication
    {

        private void Application_Start(object sender, EventArgs e)
        {
        }

        private void Application_End(object sender, EventArgs e)
        {
        }

        private void Application_Error(object sender, EventArgs e)
        {
            string strerr = string.Empty;
            // Server.GetLastError returns the exception that ended the failing request; its
            // ToString includes the type, the message and the stack trace.
            strerr = string.Format("Url{0}{1}", Request.Path, Server.GetLastError().ToString());
            string logFolder = "C:\\\\TemplateLog";
            // The folder is created on first use so that opening the file below does not fail
            // because the directory is missing.
            if (!System.IO.Directory.Exists(logFolder))
            {
                System.IO.Directory.CreateDirectory(logFolder);
            }
            // The date in yyyyMMdd form is part of the name, so every error on one day goes to the
            // same file and a new file starts each day.
            string logFile = logFolder + "\\Log" + System.DateTime.Now.ToString("yyyyMMdd") + ".log";
            FileInfo fileInfo = new FileInfo(logFile);
            // Append creates the file when it is absent and writes at its end. FileShare.Read lets
            // others read the log while it is open.
            FileStream fileStream = fileInfo.Open(FileMode.Append, FileAccess.Write, FileShare.Read);
            System.IO.StreamWriter streamWriter = new StreamWriter(fileStream);
            // The millisecond timestamp keeps the order of entries written close together. The
            // text is buffered and reaches the file when the writer is closed.
            streamWriter.WriteLine(string.Format("{0} | --> {1} ", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss:fff"), strerr + e.ToString()));
            //close the files
            streamWriter.Close();
            fileStream.Close();
        }

        private void Session_Start(object sender, EventArgs e)
        {
        }

        private void Session_End(object sender, EventArgs e)
        {
        }
    }
}

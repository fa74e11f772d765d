/*
 * Reads logging settings from the application's appSettings and appends text lines to a log file.
 * The constructor reads the CreateLog flag first and then builds the file path, copying both into
 * instance and static properties. The static copies let CreateAPILogStatic log without an
 * instance, but they hold whatever the most recently constructed BaseClass set. Nothing is written
 * when logging is off or the path is empty.
 */
using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.IO;

namespace NorreLio.Integration
{
    public class BaseClass
    {
        private string errorMessage = string.Empty;
        public string ErrorMessage
        {
            get { return errorMessage; }
            set { errorMessage = value; }
        }
        private string stackTrace = string.Empty;
        public string StackTrace
        {
            get { return stackTrace; }
            set { stackTrace = value; }
        }
        private bool exists;
        public bool Exists
        {
            get { return exists; }
            set { exists = value; }
        }

        private bool isCreateLog;
        public bool IsCreateLog
        {
            get { return isCreateLog; }
            set { isCreateLog = value; }
        }

        private static bool isCreateLogStatic;
        public static bool IsCreateLogStatic
        {
            get { return isCreateLogStatic; }
            set { isCreateLogStatic = value; }
        }
        private string _globalLogFilePath;
        public string GlobalLogFilePath
        {
            get { return _globalLogFilePath; }
            set { _globalLogFilePath = value; }
        }

        private static string _globalLogFilePathStatic;
        public static string GlobalLogFilePathStatic
        {
            get { return _globalLogFilePathStatic; }
            set { _globalLogFilePathStatic = value; }
        }

        public BaseClass()
        {
            // The flag must be stored in IsCreateLog before InitializeLogPath runs, because that
            // method checks it; in the reverse order the path would always come back empty.
            bool status = this.GetCreateLogStatus();
            // Assigning to static 
            BaseClass.IsCreateLogStatic = status;
            // Assigning to non-static
            IsCreateLog = status;
            // Getting log filepath
            string filepath = this.InitializeLogPath();

            BaseClass.GlobalLogFilePathStatic = filepath;
            GlobalLogFilePath = filepath;
        }

        /// <summary>
        /// Returns false when the CreateLog key is missing or isn't boolean text. Convert.ToBoolean
        /// on a null string gives false, and text such as "yes" throws FormatException, which the
        /// catch turns into false.
        /// </summary>
        public bool GetCreateLogStatus()
        {
            try
            {
                return Convert.ToBoolean(ConfigurationManager.AppSettings.Get("CreateLog"));
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only when logging is on does this create the LogPath directory if it is absent and join
        /// it to LogFileName with a backslash; for example, Logs and api.log give Logs\api.log.
        /// Errors from the directory calls are not caught and reach the constructor.
        /// </summary>
        public string InitializeLogPath()
        {
            if (IsCreateLog)
            {
                string logPath = ConfigurationManager.AppSettings.Get("LogPath");
                if (!Directory.Exists(logPath))
                {
                    Directory.CreateDirectory(logPath);
                }
                string logFile = ConfigurationManager.AppSettings.Get("LogFileName");
                logPath = logPath + "\\" + logFile;
                return logPath;
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Appends one line per call, creating the file if needed. File errors propagate to the
        /// caller.
        /// </summary>
        public void CreateAPILog(string message)
        {
            if (IsCreateLog && !string.IsNullOrEmpty(GlobalLogFilePath))
            {
                File.AppendAllText(GlobalLogFilePath, message + Environment.NewLine);

            }
        }

        /// <summary>
        /// Reads the static copies, so it writes only after some BaseClass has been constructed
        /// with logging on.
        /// </summary>
        public static void CreateAPILogStatic(string message)
        {
            if (IsCreateLogStatic && !string.IsNullOrEmpty(BaseClass.GlobalLogFilePathStatic))
            {
                File.AppendAllText(BaseClass.GlobalLogFilePathStatic , message + Environment.NewLine);

            }
        }
    }
}

/*
 * Holds one named SQL Server connection entry plus installation values, and builds a connection
 * string from its server, port, login and database through SqlConnectionStringBuilder. Settings
 * fills instances from its stored file, or callers set the properties directly.
 */
using System;
using System.Data.SqlClient;

namespace NorreLio.Integration.Configuration
{
    public class Setting
    {
        private string name = string.Empty;
        private string serverName = string.Empty;
        private string databaseName = string.Empty;
        /// <summary>
        /// 1433 is the standard SQL Server port, so GetConnectionString appends the port only when
        /// it differs from this value.
        /// </summary>
        private int port = 1433;
        private string username = string.Empty;
        private string password = string.Empty;
        private string obberenUser = string.Empty;
        private string installationKey = string.Empty;
        private string activationPassword = string.Empty;

        /// <summary>
        /// Settings.ActiveCount counts entries with this flag set, and
        /// Settings.GetFirstActiveSetting uses it to pick an entry.
        /// </summary>
        private bool active;

        #region "Constructors"
        public Setting() { }
        /// <summary>
        /// Settings keys its dictionary by Name, so the name must be set before the instance is
        /// added there.
        /// </summary>
        public Setting(string name)
        {
            this.Name = name;
        }

        #endregion

        public string GetConnectionString()
        {
            // This throws only when all four fields are empty; if any one is set, the builder runs
            // with the others blank.
            if (this.ServerName.Length == 0 && this.Username.Length == 0 && this.Password.Length == 0 && this.DatabaseName.Length == 0)
            {
                throw
                    new Exception(
                        "Please use the settings class to retrieve the setting details by using the GetDetail method.");
            }

            var connectionString = string.Empty;
            var serverName = this.ServerName;

            // For example, ServerName "db01" with Port 1450 gives the DataSource "db01,1450", the
            // host-comma-port form; with 1433 it stays "db01".
            if (this.Port != 1433)
            {
                serverName = string.Format("{0},{1}", serverName, this.Port);
            }

            // The builder uses SQL login credentials, a 60-second connect timeout and no pooling,
            // so each open makes a new physical connection.
            var builder = new SqlConnectionStringBuilder
            {
                ApplicationName = "BrightledgerIntegration",
                DataSource = serverName,
                UserID = this.Username,
                Password = this.Password,
                InitialCatalog = this.DatabaseName,
                ConnectTimeout = 60,
                Pooling = false
            };
            connectionString = builder.ConnectionString;

            return connectionString;
        }

        #region "Properties"
        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public string ServerName
        {
            get { return serverName; }
            set { serverName = value; }
        }

        public string DatabaseName
        {
            get { return databaseName; }
            set { databaseName = value; }
        }

        public int Port
        {
            get { return port; }
            set { port = value; }
        }

        public string Username
        {
            get { return username; }
            set { username = value; }
        }

        public string Password
        {
            get { return password; }
            set { password = value; }
        }

        public string ObberenUser
        {
            get { return obberenUser; }
            set { obberenUser = value; }
        }

        public string InstallationKey
        {
            get { return installationKey; }
            set { installationKey = value; }
        }

        public string ActivationPassword
        {
            get { return activationPassword; }
            set { activationPassword = value; }
        }

        public bool Active
        {
            get { return active; }
            set { active = value; }
        }
        #endregion

    }
}

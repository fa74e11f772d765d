/*
 * Defines the typed data set behind the stored connection settings: a single Setting table whose
 * columns are fixed in its constructor, and a row type with a typed property and a null test for
 * each column. The data set creates the table once and exposes it through Setting. Callers build
 * rows with NewSettingRow, fill them and add them with AddSettingRow. Values are read by casting
 * the stored object, so a column that holds DBNull must be tested with its Is...Null method before
 * its property is read.
 */
using System;
using System.Data;

namespace NorreLio.Integration.Configuration
{
    /// <summary>
    /// The typed data set of the settings file: one Setting row per named connection. Settings
    /// encrypts every text column but Name before it writes the file.
    /// </summary>
    public class SettingSets : DataSet
    {
        /// <summary>
        /// Created in the constructor and never replaced, so Setting always returns the table that
        /// sits in Tables.
        /// </summary>
        private SettingDataTable tableSetting;

        public SettingSets()
        {
            // DataSetName is the name the DataSet uses for its root element when it is read or
            // written as XML.
            this.DataSetName = "SettingSets";
            this.tableSetting = new SettingDataTable();
            this.Tables.Add(this.tableSetting);
        }

        public SettingDataTable Setting
        {
            get { return this.tableSetting; }
        }

        public class SettingDataTable : DataTable
        {
            public SettingDataTable() : base("Setting")
            {
                // No column has a default value, so every field of a new row is DBNull until it is
                // set. PortNumber is an int, Active is a bool and the rest are strings.
                this.Columns.Add("Name", typeof(string));
                this.Columns.Add("ServerName", typeof(string));
                this.Columns.Add("DatabaseName", typeof(string));
                this.Columns.Add("PortNumber", typeof(int));
                this.Columns.Add("Username", typeof(string));
                this.Columns.Add("Password", typeof(string));
                this.Columns.Add("ObberenUser", typeof(string));
                this.Columns.Add("Active", typeof(bool));
                this.Columns.Add("InstallationKey", typeof(string));
                this.Columns.Add("ActivationPassword", typeof(string));
            }

            public SettingRow NewSettingRow()
            {
                // The cast holds because DataTable.NewRow builds its row through
                // NewRowFromBuilder, which this table overrides to return a SettingRow.
                return (SettingRow)this.NewRow();
            }

            public void AddSettingRow(SettingRow row)
            {
                this.Rows.Add(row);
            }

            /// <summary>
            /// Lets DataTable create SettingRow objects, both for NewRow and for rows it loads
            /// itself.
            /// </summary>
            protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
            {
                return new SettingRow(builder);
            }

            protected override Type GetRowType()
            {
                return typeof(SettingRow);
            }
        }

        public class SettingRow : DataRow
        {
            internal SettingRow(DataRowBuilder builder) : base(builder) { }

            /// <summary>
            /// Each getter casts the stored value, so reading a column that holds DBNull throws
            /// InvalidCastException; check the matching Is...Null method first.
            /// </summary>
            public string Name { get { return (string)this["Name"]; } set { this["Name"] = value; } }
            public string ServerName { get { return (string)this["ServerName"]; } set { this["ServerName"] = value; } }
            public string DatabaseName { get { return (string)this["DatabaseName"]; } set { this["DatabaseName"] = value; } }
            public int PortNumber { get { return (int)this["PortNumber"]; } set { this["PortNumber"] = value; } }
            public string Username { get { return (string)this["Username"]; } set { this["Username"] = value; } }
            public string Password { get { return (string)this["Password"]; } set { this["Password"] = value; } }
            public string ObberenUser { get { return (string)this["ObberenUser"]; } set { this["ObberenUser"] = value; } }
            public bool Active { get { return (bool)this["Active"]; } set { this["Active"] = value; } }
            public string InstallationKey { get { return (string)this["InstallationKey"]; } set { this["InstallationKey"] = value; } }
            public string ActivationPassword { get { return (string)this["ActivationPassword"]; } set { this["ActivationPassword"] = value; } }

            public bool IsNameNull() { return this.IsNull("Name"); }
            public bool IsServerNameNull() { return this.IsNull("ServerName"); }
            public bool IsDatabaseNameNull() { return this.IsNull("DatabaseName"); }
            public bool IsPortNumberNull() { return this.IsNull("PortNumber"); }
            public bool IsUsernameNull() { return this.IsNull("Username"); }
            public bool IsPasswordNull() { return this.IsNull("Password"); }
            public bool IsObberenUserNull() { return this.IsNull("ObberenUser"); }
            public bool IsActiveNull() { return this.IsNull("Active"); }
            public bool IsInstallationKeyNull() { return this.IsNull("InstallationKey"); }
            public bool IsActivationPasswordNull() { return this.IsNull("ActivationPassword"); }
        }
    }
}

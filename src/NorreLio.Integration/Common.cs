using System;
using System.Data;
using System.Data.SqlClient;
using System.Reflection;
using System.Security;
using System.Text.RegularExpressions;
using NorreLio.Classes;
using NorreLio.Integration.Configuration;
using NorreLio.Integration.ObberenWeb;

namespace NorreLio.Integration
{
    /// <summary>
    /// The company that a public call works on: the named setting, the licence and compatibility
    /// checks made before any work, and the company-wide values read from its database. The values
    /// are static and shared, so every call replaces them.
    /// </summary>
    public class Common
    {
        /// <summary>
        /// Stands for a date that was not given. It lies inside the SQL Server datetime range, so
        /// it can be stored.
        /// </summary>
        public static readonly DateTime DefaultDate = new DateTime(1900, 1, 1);

        /// <summary>
        /// The name of the setting (see Configuration.Settings) that locates the company database.
        /// </summary>
        public static string SettingName { get; set; }

        /// <summary>
        /// The accounting user named in the setting; set by GetSqlConnection.
        /// </summary>
        public static string Username { get; set; }

        public static int DatabaseVersion { get; set; }

        public static DatabaseEdition Edition { get; set; }

        public static Release Release { get; set; }

        internal static CoOpts CompanyOptions { get; set; } = new CoOpts();

        internal static LastIDs LastIDs { get; set; } = new LastIDs();

        /// <summary>
        /// Asks the licence service whether the installation key of the setting is licensed. Any
        /// other answer, a missing setting or a failed call returns false, with the reason in an
        /// unlicensed xml string.
        /// </summary>
        public static bool CheckAPILicensing(out string xmlString)
        {
            xmlString = string.Empty;
            string message;
            try
            {
                Setting setting = GetSetting();
                if (setting == null)
                {
                    message = string.Format("The setting {0} could not be found.", SettingName);
                }
                else if (new CalneroWebWPF().ReturnProductActiveFlag(setting.InstallationKey))
                {
                    return true;
                }
                else
                {
                    message = "The installation key of this setting is not licensed for the API.";
                }
            }
            catch (Exception ex)
            {
                message = string.Format("The licence could not be checked: {0}", ex.Message);
            }

            xmlString = string.Format("<?xml version=\"1.0\" encoding=\"utf-8\" ?><unlicensed>{0}</unlicensed>", SecurityElement.Escape(message));
            return false;
        }

        /// <summary>
        /// A new, closed connection to the database of the setting.
        /// </summary>
        public static SqlConnection GetSqlConnection()
        {
            Setting setting = GetSetting();
            if (setting == null)
            {
                throw new InvalidUserOperationException(string.Format("The setting {0} could not be found.", SettingName));
            }

            Username = setting.ObberenUser;
            return new SqlConnection(setting.GetConnectionString());
        }

        /// <summary>
        /// Reads the version, edition and release of the company database from tblVersion. A
        /// database without a version row, or with an edition or release the API does not know,
        /// is incompatible: false, with the reason in an incompatible xml string. A compatible
        /// database also has its company options, last document numbers and financial years loaded.
        /// </summary>
        public static bool CheckAPICompatibility(SqlConnection connection, out string xmlString)
        {
            xmlString = string.Empty;
            string message = string.Empty;
            bool openedHere = connection.State != ConnectionState.Open;
            try
            {
                if (openedHere)
                {
                    connection.Open();
                }

                using (SqlDataReader reader = new SqlCommand("SELECT intVersion, intEdition, intRelease FROM tblVersion", connection).ExecuteReader())
                {
                    if (!reader.Read())
                    {
                        message = "The database version could not be found.";
                    }
                    else
                    {
                        DatabaseVersion = Convert.ToInt32(reader[0]);
                        int edition = Convert.ToInt32(reader[1]);
                        int release = Convert.ToInt32(reader[2]);
                        if (!Enum.IsDefined(typeof(DatabaseEdition), edition))
                        {
                            message = string.Format("The database edition {0} is not supported by the API.", edition);
                        }
                        else if (release != (int)Release.Update_1 && release != (int)Release.Update_2)
                        {
                            message = string.Format("The database release {0} is not supported by the API.", release);
                        }
                        else
                        {
                            Edition = (DatabaseEdition)edition;
                            Release = (Release)release;
                        }
                    }
                }

                if (message.Length == 0)
                {
                    LoadCompanyOptions(connection);
                    GetLastIDs(connection);
                    LoadCompanyYears(connection);
                }
            }
            catch (SqlException ex)
            {
                message = string.Format("The database version could not be read: {0}", ex.Message);
            }
            finally
            {
                if (openedHere && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            if (message.Length == 0)
            {
                return true;
            }

            xmlString = string.Format("<?xml version=\"1.0\" encoding=\"utf-8\" ?><incompatible>{0}</incompatible>", SecurityElement.Escape(message));
            return false;
        }

        /// <summary>
        /// Loads the last document numbers from the single row of tblLastIDs into LastIDs.
        /// </summary>
        internal static void GetLastIDs(SqlConnection connection)
        {
            LastIDs lastIDs = new LastIDs();
            SqlCommand command = new SqlCommand("SELECT lngQuSysNumber, lngQuoteNumber, lngSONumber, lngInvNumber, lngCNNumber, lngRQNumber, lngPONumber, lngPINumber, lngDNNumber, lngCRNumber, lngRCNumber, lngJENumber, lngRFQNumber, lngPSNumber, lngGVNumber, lngPYNumber FROM tblLastIDs", connection);
            using (SqlDataReader reader = command.ExecuteReader())
            {
                if (reader.Read())
                {
                    Func<int, long> number = i => reader.IsDBNull(i) ? 0 : Convert.ToInt64(reader[i]);
                    lastIDs.FHQNumber = number(0);
                    lastIDs.SQNumber = number(1);
                    lastIDs.SONumber = number(2);
                    lastIDs.SINumber = number(3);
                    lastIDs.CNNumber = number(4);
                    lastIDs.PQNumber = number(5);
                    lastIDs.PONumber = number(6);
                    lastIDs.PINumber = number(7);
                    lastIDs.DNNumber = number(8);
                    lastIDs.CRNumber = number(9);
                    lastIDs.RCNumber = number(10);
                    lastIDs.JENumber = number(11);
                    lastIDs.RFQNumber = number(12);
                    lastIDs.PSNumber = number(13);
                    lastIDs.GVNumber = number(14);
                    lastIDs.PYNumber = number(15);
                    lastIDs.Populated = true;
                }
            }

            LastIDs = lastIDs;
        }

        /// <summary>
        /// Sets the financial years in mSysVariables from tblCompany, as clLinkedAccounts does;
        /// the saves of vendors and customers count this year's purchases and sales from them.
        /// </summary>
        private static void LoadCompanyYears(SqlConnection connection)
        {
            using (SqlDataReader reader = new SqlCommand("SELECT dteEarliestTran, dteYearEnds, dteYearStarts, dteLYStarted, dteLYEnded FROM tblCompany", connection).ExecuteReader())
            {
                if (reader.Read())
                {
                    mSysVariables.dteEarliestAllowed = Convert.ToDateTime(reader[0]);
                    mSysVariables.dteCurrentYearEnds = Convert.ToDateTime(reader[1]);
                    mSysVariables.dteCurrentYearBegan = Convert.ToDateTime(reader[2]);
                    mSysVariables.dteLYStarted = Convert.ToDateTime(reader[3]);
                    mSysVariables.dteLYEnded = Convert.ToDateTime(reader[4]);
                }
            }
        }

        /// <summary>
        /// Fills CompanyOptions from the first row of tblCoOpts. Each column is named by a type
        /// prefix of three letters and the option's name (bitNegInv, intAPCodeConvention,
        /// strAPCodeConSeg1CharType), so a column sets the option of that name.
        /// </summary>
        private static void LoadCompanyOptions(SqlConnection connection)
        {
            CoOpts options = new CoOpts();
            using (SqlDataReader reader = new SqlCommand("SELECT * FROM tblCoOpts", connection).ExecuteReader())
            {
                if (reader.Read())
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        string name = reader.GetName(i);
                        PropertyInfo property = name.Length > 3 ? typeof(CoOpts).GetProperty(name.Substring(3)) : null;
                        if (property == null || !property.CanWrite || reader.IsDBNull(i))
                        {
                            continue;
                        }

                        Type type = property.PropertyType;
                        property.SetValue(options, type.IsEnum ? Enum.ToObject(type, Convert.ToInt32(reader[i])) : Convert.ChangeType(reader[i], type));
                    }

                    options.Populated = true;
                }
            }

            CompanyOptions = options;
        }

        /// <summary>
        /// The number of home currency units that one unit of the currency buys on the date: the
        /// latest rate in tblCurrencyRates dated on or before it. The home currency, and a currency
        /// with no rate yet, give 1.
        /// </summary>
        internal static decimal GetExchangeRate(string currencyCode, string homeCurrencyCode, DateTime date, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            if (string.IsNullOrEmpty(currencyCode) || string.Equals(currencyCode, homeCurrencyCode, StringComparison.OrdinalIgnoreCase))
            {
                return decimal.One;
            }

            bool openedHere = connection.State != ConnectionState.Open;
            try
            {
                if (openedHere)
                {
                    connection.Open();
                }

                SqlCommand command = new SqlCommand("SELECT TOP 1 decRate FROM tblCurrencyRates WHERE strCurrency = @strCurrency AND dteDate <= @dteDate ORDER BY dteDate DESC", connection, transaction);
                command.Parameters.AddWithValue("@strCurrency", currencyCode);
                command.Parameters.AddWithValue("@dteDate", date);
                object rate = command.ExecuteScalar();
                return rate == null || rate == DBNull.Value ? decimal.One : Convert.ToDecimal(rate);
            }
            finally
            {
                if (openedHere && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Reads a yes/no value from xml text: true, yes, y or 1 give true; false, no, n or 0 give
        /// false, in any case. Empty or other text gives the default.
        /// </summary>
        internal static bool GetBooleanValue(string value, bool defaultValue = false)
        {
            switch ((value ?? string.Empty).Trim().ToLower())
            {
                case "true":
                case "yes":
                case "y":
                case "1":
                    return true;
                case "false":
                case "no":
                case "n":
                case "0":
                    return false;
                default:
                    return defaultValue;
            }
        }

        /// <summary>
        /// Makes request xml loadable: a bare ampersand becomes &amp;amp; (entities already written
        /// stay as they are), and the text is trimmed, so null or blank input becomes empty.
        /// </summary>
        internal static string ReplaceUnwantedCharacters(string xmlString)
        {
            if (string.IsNullOrEmpty(xmlString))
            {
                return string.Empty;
            }

            return Regex.Replace(xmlString, @"&(?!(amp|lt|gt|quot|apos|#[0-9]+|#x[0-9a-fA-F]+);)", "&amp;").Trim();
        }

        /// <summary>
        /// The next customer (AR) or vendor (AP) number under the first-characters-of-name code
        /// convention: the prefix followed by a running number of segment 2's width. For example,
        /// with a width of 3, "BLU" gives BLU001, then BLU002. An empty string when the running
        /// number no longer fits the width.
        /// </summary>
        internal static string GenerateNumber(Module module, string prefix, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            string table = module == Module.AR ? "tblCustomers" : "tblVendors";
            string column = module == Module.AR ? "strCustName" : "strVendName";
            int width = module == Module.AR ? CompanyOptions.ARCodeConSeg2CharCount : CompanyOptions.APCodeConSeg2CharCount;
            long last = 0;

            bool openedHere = connection.State != ConnectionState.Open;
            try
            {
                if (openedHere)
                {
                    connection.Open();
                }

                // The table and column come only from the fixed names above.
                SqlCommand command = new SqlCommand(string.Format("SELECT {0} FROM {1} WHERE {0} LIKE @prefix", column, table), connection, transaction);
                command.Parameters.AddWithValue("@prefix", prefix + "%");
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string used = Convert.ToString(reader[0]);
                        string suffix = used.Length > prefix.Length ? used.Substring(prefix.Length) : string.Empty;
                        long number;
                        if ((width == 0 || suffix.Length == width) && Regex.IsMatch(suffix, "^[0-9]+$") && long.TryParse(suffix, out number) && number > last)
                        {
                            last = number;
                        }
                    }
                }
            }
            finally
            {
                if (openedHere && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }

            string next = (last + 1).ToString().PadLeft(width, '0');
            return width > 0 && next.Length > width ? string.Empty : prefix + next;
        }

        /// <summary>
        /// Whether the tax code may be used in the journal (see mEntEnums.PL_AllowedTaxcode); a
        /// code allowed in all journals has intAllowedJournals 0.
        /// </summary>
        internal static bool AllowedTaxcodeJournal(SqlConnection connection, int allowedJournal, string taxCode)
        {
            bool openedHere = connection.State != ConnectionState.Open;
            try
            {
                if (openedHere)
                {
                    connection.Open();
                }

                SqlCommand command = new SqlCommand("SELECT COUNT(*) FROM tblTaxCodes WHERE strTaxCode = @strTaxCode AND intAllowedJournals IN (0, @intAllowedJournals)", connection);
                command.Parameters.AddWithValue("@strTaxCode", taxCode);
                command.Parameters.AddWithValue("@intAllowedJournals", allowedJournal);
                return Convert.ToInt32(command.ExecuteScalar()) > 0;
            }
            finally
            {
                if (openedHere && connection.State != ConnectionState.Closed)
                {
                    connection.Close();
                }
            }
        }

        /// <summary>
        /// Runs the query on a connection of its own to the setting's database and returns the rows.
        /// </summary>
        internal DataTable GetDBRecordsasDataset(string sql)
        {
            DataTable table = new DataTable();
            using (SqlConnection connection = GetSqlConnection())
            {
                new SqlDataAdapter(sql, connection).Fill(table);
            }

            return table;
        }

        private static Setting GetSetting()
        {
            return new Settings(Settings.ObberenApplication.Integration).GetDetail(SettingName ?? string.Empty);
        }
    }
}

using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;
using System.Runtime.ExceptionServices;
using NorreLio.Integration.Configuration;
using Xunit;

// Common holds the open company in static members, and the settings file is shared: tests run
// one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NorreLio.Integration.Tests
{
    /// <summary>
    /// A fresh company for one test. A setting with a new name points at a new database on the SQL
    /// Server stand-in (127.0.0.1, port NORRELIO_SQL_PORT), which creates it with the company
    /// schema on first login. The setting is saved through Settings, and the company is opened
    /// through Common as a public call does after the licence gate: SettingName,
    /// GetSqlConnection (left open in Connection) and CheckAPICompatibility. Dispose closes the
    /// connection and removes the setting.
    /// </summary>
    public sealed class TestCompany : IDisposable
    {
        public string SettingName { get; private set; }
        public string DatabaseName { get; private set; }
        public SqlConnection Connection { get; private set; }

        public TestCompany()
        {
            string id = Guid.NewGuid().ToString("N").Substring(0, 12);
            SettingName = "Test " + id;
            DatabaseName = "Test" + id;
            string port = Environment.GetEnvironmentVariable("NORRELIO_SQL_PORT");
            if (string.IsNullOrEmpty(port))
            {
                throw new InvalidOperationException("NORRELIO_SQL_PORT is not set: start stubs/SqlServer (./build.sh test does).");
            }

            Settings settings = new Settings(Settings.ObberenApplication.Integration);
            settings.Add(new Setting(SettingName) { ServerName = "127.0.0.1", Port = int.Parse(port), DatabaseName = DatabaseName, Username = "sa", Password = "test", ObberenUser = "Tester", Active = true });
            settings.SaveSettings();
            Open();
        }

        /// <summary>
        /// Opens the company through Common again, e.g. after tblVersion was changed.
        /// </summary>
        public void Open()
        {
            if (Connection != null)
            {
                Connection.Close();
            }

            Common.SettingName = SettingName;
            Connection = Common.GetSqlConnection();
            Connection.Open();
            string xml;
            if (!Common.CheckAPICompatibility(Connection, out xml))
            {
                throw new InvalidOperationException(xml);
            }
        }

        /// <summary>
        /// Runs SQL on a connection of its own; the values are the parameters @p0, @p1, ...
        /// </summary>
        public int Execute(string sql, params object[] values)
        {
            return Run(sql, values, command => command.ExecuteNonQuery());
        }

        public object Scalar(string sql, params object[] values)
        {
            return Run(sql, values, command => command.ExecuteScalar());
        }

        public DataTable Query(string sql, params object[] values)
        {
            return Run(sql, values, command =>
            {
                DataTable table = new DataTable();
                new SqlDataAdapter(command).Fill(table);
                return table;
            });
        }

        private T Run<T>(string sql, object[] values, Func<SqlCommand, T> run)
        {
            using (SqlConnection connection = new SqlConnection(Connection.ConnectionString))
            {
                connection.Open();
                SqlCommand command = new SqlCommand(sql, connection);
                for (int i = 0; i < values.Length; i++)
                {
                    command.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
                }

                return run(command);
            }
        }

        /// <summary>
        /// Gives a Documents, Enquiries or Maintenance object this company's connection, as its
        /// public methods do after the gate (the field "connection", static in Enquiries).
        /// </summary>
        public T Attach<T>(T target)
        {
            Private.SetField(target, "connection", Connection);
            return target;
        }

        public void Dispose()
        {
            if (Connection != null)
            {
                Connection.Close();
            }

            Settings settings = new Settings(Settings.ObberenApplication.Integration);
            settings.Remove(SettingName);
            settings.SaveSettings();
        }
    }

    /// <summary>
    /// Calls private and internal members by name. Ref and out arguments are written back into
    /// the args array; an exception thrown by the member is rethrown as itself.
    /// </summary>
    public static class Private
    {
        private const BindingFlags All = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// Calls the instance member of target, or the static member when target is a Type.
        /// </summary>
        public static object Call(object target, string method, params object[] args)
        {
            Type type = target as Type ?? target.GetType();
            MethodInfo found = type.GetMethods(All).FirstOrDefault(m => m.Name == method && Fits(m.GetParameters(), args));
            if (found == null)
            {
                throw new MissingMethodException(type.FullName, method);
            }

            try
            {
                return found.Invoke(found.IsStatic ? null : target, args);
            }
            catch (TargetInvocationException ex)
            {
                ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
                throw;
            }
        }

        public static T Call<T>(object target, string method, params object[] args)
        {
            return (T)Call(target, method, args);
        }

        public static object GetField(object target, string name)
        {
            Type type = target as Type ?? target.GetType();
            return Field(type, name).GetValue(target is Type ? null : target);
        }

        public static void SetField(object target, string name, object value)
        {
            Type type = target as Type ?? target.GetType();
            Field(type, name).SetValue(target is Type ? null : target, value);
        }

        private static FieldInfo Field(Type type, string name)
        {
            for (Type t = type; t != null; t = t.BaseType)
            {
                FieldInfo field = t.GetField(name, All);
                if (field != null)
                {
                    return field;
                }
            }

            throw new MissingFieldException(type.FullName, name);
        }

        private static bool Fits(ParameterInfo[] parameters, object[] args)
        {
            if (parameters.Length != args.Length)
            {
                return false;
            }

            for (int i = 0; i < args.Length; i++)
            {
                Type type = parameters[i].ParameterType;
                type = type.IsByRef ? type.GetElementType() : type;
                if (args[i] == null ? type.IsValueType && !parameters[i].IsOut : !type.IsInstanceOfType(args[i]))
                {
                    return false;
                }
            }

            return true;
        }
    }
}

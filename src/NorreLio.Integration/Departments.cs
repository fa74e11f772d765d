/*
 * Looks up rows in tblDepartments: a description to its intDept number, an intDept number back to
 * its description, and whether a GL department's number exists. Each method opens the connection
 * only if it is not already open, and closes it afterwards only in that case. A caller's open
 * connection therefore stays open. A passed transaction is set on the command, as ADO.NET requires
 * for a connection with a pending transaction.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using NorreLio.Classes;
using Microsoft.VisualBasic;

namespace NorreLio.Integration
{
	class Departments
	{
		public static int GetDepartmentID(string name, ref SqlConnection connection, ref SqlTransaction transaction)
		{
			int departmentID = 0;
			// This flag stays true only when this method opens the connection itself; the finally
			// block uses it to decide whether to close.
			bool connected = true;
			try
			{
				// An empty name returns 0 before the connection is touched, which is why the
				// finally block also checks the name length.
				if (name.Length == 0)
					return departmentID;
				
				if (connection.State != ConnectionState.Open)
				{
					connection.Open();
				}
				else { connected = false; }

				SqlCommand command = new SqlCommand("select intDept from tblDepartments where strDesc = @SQstrDesc", connection);
				command.Parameters.AddWithValue("@SQstrDesc", name);

				if (transaction != null)
				{ command.Transaction = transaction; }
				
				// ExecuteScalar gives null when no row matches, so an unknown description raises
				// the user-facing exception instead of returning 0.
				object value = command.ExecuteScalar();
				if (value != null)
					departmentID = Convert.ToInt32(value);
				else
					throw new InvalidUserOperationException("Invalid Department Description. Please enter valid Department Description");
			}
			catch (Exception ex)
			{
				departmentID = 0;
				throw(ex);
			}
			finally
			{
				if ((name.Length > 0) && (connected) && (connection.State != ConnectionState.Closed)) { connection.Close(); }
			}
			return departmentID;
		}

		public static bool Exists(Integration.GL.Department department, ref SqlConnection connection, ref SqlTransaction transaction)
		{
			bool exists = false;
			bool connected = true;

			try
			{
				if (connection.State != ConnectionState.Open)
				{
					connection.Open();
				}
				else { connected = false; }

				SqlCommand command = new SqlCommand("select intDept from tblDepartments where intDept = @SQintDept", connection);
				command.Parameters.AddWithValue("@SQintDept", department.Dpt);

				if (transaction != null)
				{ command.Transaction = transaction; }

				object value = command.ExecuteScalar();
				// Any nonzero intDept converts to true; for example, 12 gives true.
				if (value != null)
					exists = Convert.ToBoolean(value);
			}
			catch (Exception ex)
			{
				exists = false;
				throw ex;
			}
			finally
			{
				if ((connected) && (connection.State != ConnectionState.Closed)) { connection.Close(); }
			}
			return exists;
		}
		
		public static string GetDepartmentName(int departmentID, ref SqlConnection connection, ref SqlTransaction transaction)
		{
			string departmentName = string.Empty;
			bool connected = true;
			try
			{
				// Zero stands for no department and returns an empty string without running a
				// query, so the finally block leaves the connection alone.
				if (departmentID == 0)
					return departmentName;

				if (connection.State != ConnectionState.Open)
				{
					connection.Open();
				}
				else { connected = false; }

				SqlCommand command = new SqlCommand("select strDesc from tblDepartments where intDept = @SQintDept", connection);
				command.Parameters.AddWithValue("@SQintDept", departmentID);

				if (transaction != null)
				{ command.Transaction = transaction; }

				object value = command.ExecuteScalar();
				if (value != null)
					departmentName = Convert.ToString(value);
			}
			catch (Exception ex)
			{
				departmentName = string.Empty;
				throw(ex);
			}
			finally
			{
				if ((departmentID != 0) && (connected) && (connection.State != ConnectionState.Closed)) { connection.Close(); }
			}
			return departmentName;
		}
	}
}

/*
 * Reads and writes inventory location rows in tblInvLoc through a SqlConnection and an optional
 * SqlTransaction that the caller supplies. The three lookup methods open the connection only if it
 * arrives closed, and they close it afterwards only in that case, so a caller that holds an open
 * connection and transaction keeps them across calls. GetAllLocations and GetDefaultLocation first
 * read matching names, then call GetDetails once per name to build each full Location. Save never
 * opens or closes the connection, so it must already be open.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using static NorreLio.Classes.mEnums;

namespace NorreLio.Integration
{
    internal class Locations
    {
        /// <summary>
        /// Returns a Location filled from the row whose strLocName equals name. If no row matches,
        /// the caller gets the untouched new Location. Columns are read by ordinal from select *,
        /// so the table's column order must be Name, Description, IsDefault, Type, CustSales,
        /// CustReturn, VendReceive, VendReturn.
        /// </summary>
        public static Location GetDetails(string name, ref SqlConnection connection, ref SqlTransaction transaction)
        {
            Location location = new Location();
            bool close = true;

            try
            {
                // A connection that arrives closed is opened here and close stays true, so the
                // finally block closes it. A connection that is already open is left open for the
                // caller.
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                SqlCommand command = new SqlCommand("select * from tblInvLoc where strLocName = @strLocName", connection);
                command.Parameters.AddWithValue("@strLocName", name);

                // Once a connection has a pending transaction, each command on it must be enlisted
                // in that transaction, so one is attached whenever it is given.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    // Only the first matching row is read, so any further rows with the same name
                    // are ignored.
                    if (reader.HasRows)
                    {
                        reader.Read();
                        location.Name = Convert.ToString(reader[0]);
                        location.Description = Convert.ToString(reader[1]);
                        // A NULL in any bit column makes Convert.ToBoolean throw, and the
                        // exception leaves the method through the catch block.
                        location.IsDefault = Convert.ToBoolean(reader[2]);
                        // The stored int is cast to the enum without a check, so a value with no
                        // matching member still converts.
                        location.Type = (PL_InvLocationTypes)Convert.ToInt32(reader[3]);
                        location.CustSales = Convert.ToBoolean(reader[4]);
                        location.CustReturn = Convert.ToBoolean(reader[5]);
                        location.VendReceive = Convert.ToBoolean(reader[6]);
                        location.VendReturn = Convert.ToBoolean(reader[7]);
                        reader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                location = new Location();
                throw ex;
            }
            finally
            {
                if (close)
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
            }

            return location;
        }

        /// <summary>
        /// Returns one populated Location per row in tblInvLoc, in the order the names were read.
        /// An empty table gives an empty list.
        /// </summary>
        public static List<Location> GetAllLocations(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Location> locations = new List<Location>();
            bool close = true;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                SqlCommand command = new SqlCommand("select strLocName from tblInvLoc", connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // Names are buffered and the reader is closed before any GetDetails call.
                // GetDetails runs its own command on this same connection, and an open reader on
                // that connection would block it.
                List<string> locationNames = new List<string>();

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        locationNames.Add(Convert.ToString(reader[0]));
                    }

                    reader.Close();
                }

                Location location = null;
                // The connection is open at this point, so each GetDetails call sets its close
                // flag to false and leaves the connection open. Only this method's finally block
                // may close it.
                foreach (string name in locationNames)
                {
                    location = GetDetails(name, ref connection, ref transaction);
                    locations.Add(location);
                }
            }
            catch (Exception ex)
            {
                locations = new List<Location>();
                throw ex;
            }
            finally
            {
                if (close)
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
            }

            return locations;
        }

        /// <summary>
        /// Works like GetAllLocations, restricted to rows with bitDefault = 1. Zero, one or several
        /// defaults are all returned as they are stored, each filled through GetDetails.
        /// </summary>
        public static List<Location> GetDefaultLocation(ref SqlConnection connection, ref SqlTransaction transaction)
        {
            List<Location> locations = new List<Location>();
            bool close = true;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    close = true;
                    connection.Open();
                }
                else
                {
                    close = false;
                }

                SqlCommand command = new SqlCommand("select strLocName from tblInvLoc where bitDefault = 1", connection);

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                List<string> locationNames = new List<string>();

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        locationNames.Add(Convert.ToString(reader[0]));
                    }

                    reader.Close();
                }

                Location location = null;
                foreach (string name in locationNames)
                {
                    location = GetDetails(name, ref connection, ref transaction);
                    locations.Add(location);
                }
            }
            catch (Exception ex)
            {
                locations = new List<Location>();
                throw ex;
            }
            finally
            {
                if (close)
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
            }

            return locations;
        }

        /// <summary>
        /// Inserts or updates one location and returns true when at least one row was affected.
        /// newLocation is set to the same object that was passed in, on both success and exception.
        /// </summary>
        public static bool Save(Action action, Location location, ref SqlConnection connection, ref SqlTransaction transaction, out Location newLocation)
        {
            bool flag = false;

            try
            {
                SqlCommand command = new SqlCommand();
                command.Connection = connection;

                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                // Only Insert and Update set a command text. Any other Action value reaches
                // ExecuteNonQuery with an empty command.
                if (action == Action.Insert)
                {
                    // The insert lists no column names, so the values depend on tblInvLoc's
                    // positional column order, the same order GetDetails reads by ordinal.
                    command.CommandText = "insert into tblInvLoc values (@strLocName, @strDesc, @bitDefault, @intType, @bitCustSales, @bitCustReturn, @bitVendReceive, @bitVendReturn)";
                }
                else if (action == Action.Update)
                {
                    // The update is keyed on strLocName, so a location cannot be renamed here. A
                    // name with no matching row affects zero rows, and Save returns false.
                    command.CommandText = "update tblInvLoc set strDesc = @strDesc, bitDefault = @bitDefault, intType = @intType, bitCustSales = @bitCustSales, bitCustReturn = @bitCustReturn, bitVendReceive = @bitVendReceive, bitVendReturn = @bitVendReturn where strLocName = @strLocName";
                }

                // The same eight parameters are added for both statements. In the update,
                // @strLocName appears only in the where clause.
                command.Parameters.AddWithValue("@strLocName", location.Name);
                command.Parameters.AddWithValue("@strDesc", location.Description);
                command.Parameters.AddWithValue("@bitDefault", location.IsDefault);
                command.Parameters.AddWithValue("@intType", (int)location.Type);
                command.Parameters.AddWithValue("@bitCustSales", location.CustSales);
                command.Parameters.AddWithValue("@bitCustReturn", location.CustReturn);
                command.Parameters.AddWithValue("@bitVendReceive", location.VendReceive);
                command.Parameters.AddWithValue("@bitVendReturn", location.VendReturn);

                // With one location per name, a successful call affects one row. Example: an
                // update whose name matches nothing returns 0, so flag is false.
                flag = command.ExecuteNonQuery() > 0;
                newLocation = location;
            }
            catch (Exception ex)
            {
                newLocation = location;
                flag = false;
                throw ex;
            }

            return flag;
        }
    }
}

/*
 * Reads and writes rows of tblSalesPersons, keyed by strSalesName, using a connection and
 * transaction supplied by the caller. GetDetails opens the connection if it is not already open
 * and closes it only in that case. It returns a SalesPerson whose Exists flag shows whether a row
 * was found, and it can throw for an unknown name. Save runs an insert or an update chosen by
 * Action, with the insert's value list depending on Common.DatabaseVersion. Save expects the
 * connection to be open already.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using NorreLio.Classes;

namespace NorreLio.Integration.AR
{
    /// <summary>
    /// Both methods are static and keep no state between calls.
    /// </summary>
    internal class SalesPersons
    {
        /// <summary>
        /// The connection and transaction are passed by ref but never reassigned here. With the
        /// default bypass of true, an unknown name returns a SalesPerson holding only the name,
        /// with Exists false.
        /// </summary>
        public static SalesPerson GetDetails(string salesName, ref SqlConnection connection, ref SqlTransaction transaction, bool isBypassSalesPersonValidation = true)
        {
            SalesPerson salesPerson = new SalesPerson(salesName);
            // Stays true only when this method opened the connection itself. An already open
            // connection is left open for the caller.
            bool isConnectionOpened = true;

            try
            {
                if (connection.State != ConnectionState.Open)
                {
                    connection.Open();
                }
                else
                {
                    isConnectionOpened = false;
                }

                // The name is sent as a parameter rather than pasted into the text.
                SqlCommand command = new SqlCommand("select * from tblSalesPersons where strSalesName = @strSalesName", connection);
                command.Parameters.AddWithValue("@strSalesName", salesName);

                // The command joins the caller's transaction only when one is given. Otherwise it
                // runs on the connection alone.
                if (transaction != null)
                {
                    command.Transaction = transaction;
                }

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    salesPerson.Exists = reader.HasRows;

                    // With bypass off, a missing row throws InvalidUserOperationException, naming
                    // the sales person.
                    if (!isBypassSalesPersonValidation)
                    {
                        if (!salesPerson.Exists)
                        {
                            throw new Classes.InvalidUserOperationException(salesPerson.SalesName + " is not valid Sales Person!");
                        }
                    }

                    if (salesPerson.Exists)
                    {
                        // Only the first matching row is read. Any further rows with the same name
                        // are ignored.
                        reader.Read();
                        // Fields are mapped by column position, not name, so this code depends on
                        // the column order of tblSalesPersons.
                        salesPerson.Street1 = Convert.ToString(reader[1]);
                        salesPerson.Street2 = Convert.ToString(reader[2]);
                        salesPerson.City = Convert.ToString(reader[3]);
                        salesPerson.Province = Convert.ToString(reader[4]);
                        salesPerson.Postal = Convert.ToString(reader[5]);
                        salesPerson.PhoneNumber = Convert.ToString(reader[6]);
                        salesPerson.CellNumber = Convert.ToString(reader[7]);
                        salesPerson.FaxNumber = Convert.ToString(reader[8]);
                        salesPerson.Email = Convert.ToString(reader[9]);
                        // These non-string columns are converted without a NULL check, so a NULL
                        // there raises an exception, which the catch passes on. Convert.ToString
                        // turns a NULL into an empty string.
                        salesPerson.YTDSales = Convert.ToDecimal(reader[10]);
                        salesPerson.InActive = Convert.ToBoolean(reader[11]);
                        salesPerson.Updated = Convert.ToDateTime(reader[12]);
                        salesPerson.Since = Convert.ToDateTime(reader[13]);
                        salesPerson.Notes = Convert.ToString(reader[14]);
                        // Ordinal 15 is not read, so ID keeps the Guid that the constructor made.
                        salesPerson.Country = Convert.ToString(reader[16]);

                        // A NULL country code leaves CountryCode as an empty string. Save turns an
                        // empty string back into NULL.
                        if (!reader.IsDBNull(17))
                        {
                            salesPerson.CountryCode = Convert.ToString(reader[17]);
                        }

                        salesPerson.Facebook = Convert.ToString(reader[18]);
                        salesPerson.LinkedIn = Convert.ToString(reader[19]);
                        salesPerson.Skype = Convert.ToString(reader[20]);

                        // The picture is cast straight to a byte array. A NULL leaves Image null.
                        if (!reader.IsDBNull(21))
                        {
                            salesPerson.Image = (byte[])reader[21];
                        }

                        reader.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure is passed on to the caller. The finally block still closes a
                // connection that this method opened.
                salesPerson = new SalesPerson(salesName);
                throw ex;
            }
            finally
            {
                // Closes only a connection this method opened, and only if it is not already
                // closed. A caller's open connection stays usable.
                if (isConnectionOpened)
                {
                    if (connection.State != ConnectionState.Closed)
                    {
                        connection.Close();
                    }
                }
            }

            return salesPerson;
        }

        /// <summary>
        /// Runs on the connection and transaction as given and does not open the connection. It
        /// returns true when at least one row was affected, and newSalesPerson is always the same
        /// object as salesPerson.
        /// </summary>
        public static bool Save(Action action, SalesPerson salesPerson, ref SqlConnection connection, ref SqlTransaction transaction, out SalesPerson newSalesPerson)
        {
            bool returnValue = false;

            try
            {
                SqlCommand command = new SqlCommand();
                command.Connection = connection;
                // A null transaction runs the command outside any transaction.
                command.Transaction = transaction;

                if (action == Action.Insert)
                {
                    // The insert names no columns, so the values must follow the table's column
                    // order. The base list has 22 parameters.
                    command.CommandText = "insert into tblSalesPersons values " +
                        "(@strSalesName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @decYTDSales, @bitInactive, @dteUpdated, @dteSince, @strNotes, @uID, @strCountry, @strCountryCode, @strFacebook, @strLinkedIn, @strSkype, @imgPicture)";
                    // The checks run in order and the later one overwrites the earlier. Version
                    // 1322 adds three literal zeros, giving 25 values. Version 1340 passes both
                    // checks and ends with the GETDATE() variant, giving 26 values.
                    if (Common.DatabaseVersion >= 1322)
                    {
                        command.CommandText = "insert into tblSalesPersons values " +
                        "(@strSalesName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @decYTDSales, @bitInactive, @dteUpdated, @dteSince, @strNotes, @uID, @strCountry, @strCountryCode, @strFacebook, @strLinkedIn, @strSkype, @imgPicture,0,0,0)";
                    }
                    if (Common.DatabaseVersion >= 1335)
                    {
                        command.CommandText = "insert into tblSalesPersons values " +
                        "(@strSalesName, @strStreet1, @strStreet2, @strCity, @strProvince, @strPostal, @strPhone, @strCellPhone, @strFax, @strEmail, @decYTDSales, @bitInactive, @dteUpdated, @dteSince, @strNotes, @uID, @strCountry, @strCountryCode, @strFacebook, @strLinkedIn, @strSkype, @imgPicture,0,0,0, GETDATE())";
                    }
                }
                else if (action == Action.Update)
                {
                    // The update sets every column except the name and ID. The row is matched by
                    // strSalesName, so a person's name cannot be changed through Save.
                    command.CommandText = "update tblSalesPersons set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, " +
                                          "strPhone = @strPhone, strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, decYTDSales = @decYTDSales, bitInactive = @bitInactive, " +
                                          "dteUpdated = @dteUpdated, dteSince = @dteSince, strNotes = @strNotes, strCountry = @strCountry, strCountryCode = @strCountryCode, strFacebook = @strFacebook, " +
                                          "strLinkedIn = @strLinkedIn, strSkype = @strSkype, imgPicture = @imgPicture where strSalesName = @strSalesName";
                    // From version 1335 the update also stamps dteRowUpdated with the server time.
                    if (Common.DatabaseVersion >= 1335)
                    {
                        command.CommandText = "update tblSalesPersons set strStreet1 = @strStreet1, strStreet2 = @strStreet2, strCity = @strCity, strProvince = @strProvince, strPostal = @strPostal, " +
                                              "strPhone = @strPhone, strCellPhone = @strCellPhone, strFax = @strFax, strEmail = @strEmail, decYTDSales = @decYTDSales, bitInactive = @bitInactive, " +
                                              "dteUpdated = @dteUpdated, dteSince = @dteSince, strNotes = @strNotes, strCountry = @strCountry, strCountryCode = @strCountryCode, strFacebook = @strFacebook, " +
                                              "strLinkedIn = @strLinkedIn, strSkype = @strSkype, imgPicture = @imgPicture, dteRowUpdated = GETDATE() where strSalesName = @strSalesName";
                    }
                }

                command.Parameters.AddWithValue("@strSalesName", salesPerson.SalesName);
                command.Parameters.AddWithValue("@strStreet1", salesPerson.Street1);
                command.Parameters.AddWithValue("@strStreet2", salesPerson.Street2);
                command.Parameters.AddWithValue("@strCity", salesPerson.City);
                command.Parameters.AddWithValue("@strProvince", salesPerson.Province);
                command.Parameters.AddWithValue("@strPostal", salesPerson.Postal);
                command.Parameters.AddWithValue("@strPhone", salesPerson.PhoneNumber);
                command.Parameters.AddWithValue("@strCellPhone", salesPerson.CellNumber);
                command.Parameters.AddWithValue("@strFax", salesPerson.FaxNumber);
                command.Parameters.AddWithValue("@strEmail", salesPerson.Email);
                command.Parameters.AddWithValue("@decYTDSales", salesPerson.YTDSales);
                command.Parameters.AddWithValue("@bitInactive", salesPerson.InActive);
                // dteUpdated always gets the current local time, not salesPerson.Updated.
                command.Parameters.AddWithValue("@dteUpdated", DateTime.Now);
                command.Parameters.AddWithValue("@dteSince", salesPerson.Since);
                command.Parameters.AddWithValue("@strNotes", salesPerson.Notes);

                // @uID is added only for the insert, because the update text does not reference
                // it.
                if (action == Action.Insert)
                {
                    command.Parameters.AddWithValue("@uID", salesPerson.ID);
                }

                command.Parameters.AddWithValue("@strCountry", salesPerson.Country);

                // An empty country code is stored as NULL rather than as an empty string.
                if (salesPerson.CountryCode.Length == 0)
                {
                    command.Parameters.AddWithValue("@strCountryCode", System.DBNull.Value);
                }
                else
                {
                    command.Parameters.AddWithValue("@strCountryCode", salesPerson.CountryCode);
                }

                command.Parameters.AddWithValue("@strFacebook", salesPerson.Facebook);
                command.Parameters.AddWithValue("@strLinkedIn", salesPerson.LinkedIn);
                command.Parameters.AddWithValue("@strSkype", salesPerson.Skype);

                // The type is set to Image in both branches, so a NULL binds with the same type as
                // a byte array.
                if (salesPerson.Image == null)
                {
                    command.Parameters.AddWithValue("@imgPicture", System.DBNull.Value).SqlDbType = System.Data.SqlDbType.Image;
                }
                else
                {
                    command.Parameters.AddWithValue("@imgPicture", salesPerson.Image).SqlDbType = System.Data.SqlDbType.Image;
                }

                // If an update matches no name, 0 rows are affected, so Exists and the return
                // value become false.
                int rowsAffected = command.ExecuteNonQuery();
                salesPerson.Exists = rowsAffected > 0;

                returnValue = salesPerson.Exists;

            }
            catch (Exception ex)
            {
                newSalesPerson = salesPerson;
                returnValue = false;
                throw ex;
            }

            // Reached only without an exception. The out parameter returns the same object that
            // was passed in.
            newSalesPerson = salesPerson;
            return returnValue;
        }
    }
}

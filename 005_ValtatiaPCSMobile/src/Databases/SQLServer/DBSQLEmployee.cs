/*
 * Looks up an employee's ID in the Employee table and returns it, or -1 when nothing matches. Two
 * overloads match on first and last name with inline SQL. The other two take an Operator, split
 * its name into first and last parts, and also pass its code, master flag and password to a query
 * read from the application resources under "GetEmployeeID". Each pair has one form that opens and
 * closes its own connection from a connection string and one that uses a connection the caller
 * supplies and leaves open. Any exception is rethrown to the caller.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Linq;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLEmployee
    {
        /// <summary>
        /// Opens a connection for this one query and closes it before returning. Only the first
        /// matching row is read, so when several employees share a name, the first one the server
        /// returns wins.
        /// </summary>
        public static int GetEmployeeID(string strConnection, string strFirstName, string strLastName)
        {
            // -1 stands for "not found" and is what the caller gets when no row matches.
            int intEmployeeID = -1;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    string strSQL = "SELECT [EmployeeID] FROM [Employee] WHERE [EmployeeFirstName] = @FirstName AND [EmployeeLastName] = @LastName;";
                    using (SqlCommand cmdEmployees = new SqlCommand(strSQL, scConnection))
                    {
                        cmdEmployees.Parameters.Add("@FirstName", System.Data.SqlDbType.NVarChar).Value = strFirstName;
                        cmdEmployees.Parameters.Add("@LastName", System.Data.SqlDbType.NVarChar).Value = strLastName;
                        using (SqlDataReader reader = cmdEmployees.ExecuteReader())
                        {
                            try
                            {
                                if (reader.HasRows)
                                {
                                    if (reader.Read())
                                    {
                                        // The column value is turned into a string and then into
                                        // an integer by the ConvertToInteger helper, instead of
                                        // being cast directly.
                                        intEmployeeID = reader["EmployeeID"].ToString().ConvertToInteger();
                                    }
                                }
                            }
                            finally
                            {
                                reader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intEmployeeID;
        }

        /// <summary>
        /// Runs the same name lookup on a connection the caller owns. The connection must already
        /// be open and is neither opened nor closed here, so several lookups can share it.
        /// </summary>
        public static int GetEmployeeID(SqlConnection scConnection, string strFirstName, string strLastName)
        {
            int intEmployeeID = -1;
            try
            {
                string strSQL = "SELECT [EmployeeID] FROM [Employee] WHERE [EmployeeFirstName] = @FirstName AND [EmployeeLastName] = @LastName;";
                using (SqlCommand cmdEmployees = new SqlCommand(strSQL, scConnection))
                {
                    cmdEmployees.Parameters.Add("@FirstName", System.Data.SqlDbType.NVarChar).Value = strFirstName;
                    cmdEmployees.Parameters.Add("@LastName", System.Data.SqlDbType.NVarChar).Value = strLastName;
                    using (SqlDataReader reader = cmdEmployees.ExecuteReader())
                    {
                        try
                        {
                            if (reader.HasRows)
                            {
                                if (reader.Read())
                                {
                                    intEmployeeID = reader["EmployeeID"].ToString().ConvertToInteger();
                                }
                            }
                        }
                        finally
                        {
                            reader.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intEmployeeID;
        }

        /// <summary>
        /// Finds the employee ID from an Operator's details on a connection opened here from the
        /// connection string and closed before returning.
        /// </summary>
        public static int GetEmployeeID(string strConnection, Operator oOperator)
        {
            int intEmployeeID = -1;
            string strFirstName = "";
            string strLastName = "";
            // Splits the name on single spaces: "Anna Maria Lee" gives first name "Anna" and last
            // name "Maria Lee". A one-word name gives an empty last name, and "Anna  Lee" gives
            // last name " Lee" because the empty entry is kept and joined back. Split always
            // returns at least one element, so the first check always holds.
            string[] strNames = oOperator.OperatorName.Split(' ');
            if (strNames.Length > 0)
                strFirstName = strNames[0];
            if (strNames.Length > 1)
                strLastName = string.Join(" ", strNames.Skip(1));
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    // The SQL text comes from the Xamarin.Forms application resources, so the
                    // parameter names added below must match the ones that query uses.
                    string strSQL = Application.Current.Resources["GetEmployeeID"].ToString();
                    using (SqlCommand cmdCheckEmployee = new SqlCommand(strSQL, scConnection))
                    {
                        cmdCheckEmployee.Parameters.Add("@EmployeeFirstName", System.Data.SqlDbType.NVarChar).Value = strFirstName;
                        cmdCheckEmployee.Parameters.Add("@EmployeeLastName", System.Data.SqlDbType.NVarChar).Value = strLastName;
                        // The code, master flag and password are sent along with the names; how
                        // they affect the match depends on the resource query.
                        cmdCheckEmployee.Parameters.Add("@EmployeeCode", System.Data.SqlDbType.Int).Value = oOperator.OperatorCode;
                        cmdCheckEmployee.Parameters.Add("@EmployeeMaster", System.Data.SqlDbType.Bit).Value = oOperator.OperatorMaster;
                        cmdCheckEmployee.Parameters.Add("@EmployeePassword", System.Data.SqlDbType.NVarChar).Value = oOperator.OperatorPassword;
                        // ExecuteScalar yields a single value; a null result leaves the ID at -1.
                        var result = cmdCheckEmployee.ExecuteScalar();
                        if (result != null)
                        {
                            intEmployeeID = result.ToString().ConvertToInteger();
                        }
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intEmployeeID;
        }

        /// <summary>
        /// Does the same Operator lookup on a caller-supplied connection, which must already be
        /// open and is left open. The name is split the same way as in the connection-string
        /// overload.
        /// </summary>
        public static int GetEmployeeID(SqlConnection scConnection, Operator oOperator)
        {
            int intEmployeeID = -1;
            string strFirstName = "";
            string strLastName = "";
            string[] strNames = oOperator.OperatorName.Split(' ');
            if (strNames.Length > 0)
                strFirstName = strNames[0];
            if (strNames.Length > 1)
                strLastName = string.Join(" ", strNames.Skip(1));
            try
            {
                string strSQL = Application.Current.Resources["GetEmployeeID"].ToString();
                using (SqlCommand cmdCheckEmployee = new SqlCommand(strSQL, scConnection))
                {
                    cmdCheckEmployee.Parameters.Add("@EmployeeFirstName", System.Data.SqlDbType.NVarChar).Value = strFirstName;
                    cmdCheckEmployee.Parameters.Add("@EmployeeLastName", System.Data.SqlDbType.NVarChar).Value = strLastName;
                    cmdCheckEmployee.Parameters.Add("@EmployeeCode", System.Data.SqlDbType.Int).Value = oOperator.OperatorCode;
                    cmdCheckEmployee.Parameters.Add("@EmployeeMaster", System.Data.SqlDbType.Bit).Value = oOperator.OperatorMaster;
                    cmdCheckEmployee.Parameters.Add("@EmployeePassword", System.Data.SqlDbType.NVarChar).Value = oOperator.OperatorPassword;
                    var result = cmdCheckEmployee.ExecuteScalar();
                    if (result != null)
                    {
                        intEmployeeID = result.ToString().ConvertToInteger();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intEmployeeID;
        }
    }
}

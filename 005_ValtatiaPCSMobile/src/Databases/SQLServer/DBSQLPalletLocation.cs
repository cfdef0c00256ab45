/*
 * Reads and adds rows in the dbo.PalletLocation table for pallet locations. Each operation comes
 * in two forms. One takes a connection string and opens and closes its own connection. The other
 * runs on a connection the caller passes in, and never opens or closes it, so the caller controls
 * its lifetime. Reads return only active locations as a DataTable, and the async form can also
 * narrow the result to one site. Lookups and inserts hand back an integer ID, with -1 when no ID
 * was produced.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLPalletLocation
    {
        public static DataTable GetPalletLocationTable(string strConnection)
        {
            // The table is named "PalletLocation", and its columns come from the query's select
            // list.
            var dtbl = new DataTable("PalletLocation");

            // ISNULL turns a missing label into an empty string, so callers reading
            // fldPalletLocationLabel get a string rather than DBNull.
            string sql = "SELECT fldPalletLocationID, fldPalletLocationDescription, ISNULL(fldPalletLocationLabel, '') AS fldPalletLocationLabel  FROM dbo.PalletLocation WHERE fldPalletLocationActive = 1";

            try
            {
                using (var con = new SqlConnection(strConnection))
                {
                    con.Open();
                    using (var cmd = new SqlCommand(sql, con))
                    {
                        using (var da = new SqlDataAdapter(cmd))
                        {
                            da.Fill(dtbl);
                        }
                    }
                    con.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        public static DataTable GetPalletLocationTable(SqlConnection cnn)
        {
            // Same query and result as the connection-string overload, but the command runs on cnn
            // exactly as the caller supplied it.
            var dtbl = new DataTable("PalletLocation");

            string sql = "SELECT fldPalletLocationID, fldPalletLocationDescription, ISNULL(fldPalletLocationLabel, '') AS fldPalletLocationLabel  FROM dbo.PalletLocation WHERE fldPalletLocationActive = 1";

            try
            {
                using (var cmd = new SqlCommand(sql, cnn))
                {
                    using (var da = new SqlDataAdapter(cmd))
                    {
                        da.Fill(dtbl);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return dtbl;
        }

        /// <summary>
        /// A blank, whitespace-only or omitted strSite returns active locations for every site; a
        /// non-blank value adds a site filter.
        /// </summary>
        public static async Task<DataTable> GetPalletLocationTableAsync(SqlConnection cnn, string strSite = "")
        {
            var dtbl = new DataTable("PalletLocation");
            string sql = "SELECT fldPalletLocationID, fldPalletLocationDescription, ISNULL(fldPalletLocationLabel, '') AS fldPalletLocationLabel  FROM dbo.PalletLocation WHERE fldPalletLocationActive = 1";
            // The site clause and its parameter are guarded by the same test, so the SQL text and
            // the parameter list always match.
            if (!string.IsNullOrWhiteSpace(strSite))
            {
                sql += " AND fldPalletLocationSite = @fldPalletLocationSite";
            }
            using (var cmd = new SqlCommand(sql, cnn))
            {
                if (!string.IsNullOrWhiteSpace(strSite))
                {
                    cmd.Parameters.Add("@fldPalletLocationSite", SqlDbType.NVarChar).Value = strSite;
                }
                // The named DataTable created above is replaced by whatever GetDataTableAsync
                // returns.
                using (var daAdapter = new SqlDataTableReader(cmd))
                {
                    dtbl = await daAdapter.GetDataTableAsync();
                }
            }

            return dtbl;
        }

        /// <summary>
        /// Returns the ID of the first row whose description matches strDesc, or -1 when nothing
        /// matches.
        /// </summary>
        public static int GetID(string strConnection, string strDesc)
        {
            int iID = -1;

            try
            {
                using (var con = new SqlConnection(strConnection))
                {
                    con.Open();
                    // Because the comparison uses LIKE, wildcard characters in strDesc act as
                    // patterns. For example, "Bay%" matches "Bay 1" and "Bay 2", and only the
                    // first row read is used.
                    using (var cmd = new SqlCommand("SELECT fldPalletLocationID FROM PalletLocation WHERE (fldPalletLocationDescription LIKE @fldPalletLocationDescription)", con))
                    {
                        cmd.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strDesc;

                        using (var dr = cmd.ExecuteReader())
                        {
                            try
                            {
                                // Only one row is read, so with several matches the result depends
                                // on the order the server returns them in.
                                if (dr.HasRows && dr.Read())
                                {
                                    // The value goes through its string form before
                                    // Converters.ConvertToInteger turns it into the returned int.
                                    iID = Converters.ConvertToInteger(dr["fldPalletLocationID"].ToString());
                                }
                            }
                            finally
                            {
                                dr.Close();
                            }
                        }
                    }
                    con.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return iID;
        }

        public static int GetID(SqlConnection scConnection, string strDesc)
        {
            // Stays -1 unless a matching row is read.
            int iID = -1;

            try
            {
                using (var cmd = new SqlCommand("SELECT fldPalletLocationID FROM PalletLocation WHERE (fldPalletLocationDescription LIKE @fldPalletLocationDescription)", scConnection))
                {
                    cmd.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strDesc;

                    using (var dr = cmd.ExecuteReader())
                    {
                        try
                        {
                            if (dr.HasRows && dr.Read())
                            {
                                iID = Converters.ConvertToInteger(dr["fldPalletLocationID"].ToString());
                            }
                        }
                        finally
                        {
                            dr.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return iID;
        }

        /// <summary>
        /// Adds one location and returns its new identity value. A null strLocationLabel is stored
        /// as database NULL, while an empty string is stored as an empty string.
        /// </summary>
        public static int Insert(string strConnection, string strDesc, bool blnActive, string strLocationLabel)
        {
            int ID = -1;

            try
            {
                using (var con = new SqlConnection(strConnection))
                {
                    con.Open();
                    // SELECT SCOPE_IDENTITY() runs in the same batch, so ExecuteScalar returns the
                    // identity generated by this INSERT and not one created by a trigger or
                    // another session.
                    using (var cmd = new SqlCommand("INSERT INTO [PalletLocation] ([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel); SELECT SCOPE_IDENTITY();", con))
                    {
                        cmd.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strDesc;
                        cmd.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnActive;
                        // A null label is sent as DBNull.Value, because a parameter value must be
                        // DBNull to write SQL NULL.
                        if (strLocationLabel == null)
                        {
                            cmd.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value;
                        }
                        else
                        {
                            cmd.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strLocationLabel;
                        }
                        // SCOPE_IDENTITY yields a numeric value. Its string form (for example
                        // "42") is converted to the int ID.
                        ID = Converters.ConvertToInteger(cmd.ExecuteScalar().ToString());
                    }
                    con.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return ID;
        }

        /// <summary>
        /// Same insert as the connection-string overload, run on the caller's connection, so it
        /// takes part in whatever state that connection has.
        /// </summary>
        public static int Insert(SqlConnection scConnection, string strDesc, bool blnActive, string strLocationLabel)
        {
            int ID = -1;

            try
            {
                using (var cmd = new SqlCommand("INSERT INTO [PalletLocation] ([fldPalletLocationDescription], [fldPalletLocationActive], [fldPalletLocationLabel]) VALUES (@fldPalletLocationDescription, @fldPalletLocationActive, @fldPalletLocationLabel); SELECT SCOPE_IDENTITY();", scConnection))
                {
                    cmd.Parameters.Add("@fldPalletLocationDescription", SqlDbType.NVarChar).Value = strDesc;
                    cmd.Parameters.Add("@fldPalletLocationActive", SqlDbType.Bit).Value = blnActive;
                    if (strLocationLabel == null)
                    {
                        cmd.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        cmd.Parameters.Add("@fldPalletLocationLabel", SqlDbType.NVarChar).Value = strLocationLabel;
                    }
                    // The ID comes from the identity value that the batch's SELECT returns.
                    ID = Converters.ConvertToInteger(cmd.ExecuteScalar().ToString());
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return ID;
        }
    }
}

/*
 * Checks a login and password pair against tblWorkers over the shared open connection and turns
 * the outcome into a single int code.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolLogin
    {
        private const string spCheckLogin = "SELECT [Id], [WinAppActiv] FROM tblWorkers WHERE  [WinAppPassword] = @WinAppPassword AND [WinAppLogin] = @WinAppLogin";

        /// <summary>
        /// Returns the worker's Id for a matching active worker. It returns -1 when the pair
        /// matches but WinAppActiv is false or NULL, and 0 when nothing matches or the query
        /// throws. Only the first matching row is examined.
        /// </summary>
        public int CheckLogin(string login, string pass)
        {
            try
            {
                SqlCommand myCommand = new SqlCommand(
                    spCheckLogin, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@WinAppLogin", SqlDbType.NVarChar).Value = login;
                myCommand.Parameters.Add("@WinAppPassword", SqlDbType.NVarChar).Value = pass;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        bool isactiv = rdr["WinAppActiv"] == DBNull.Value ? false : (bool)rdr["WinAppActiv"];

                        if (isactiv)
                        {
                            // Returning from inside the using block still disposes the reader.
                            return (int)rdr["Id"];
                        }
                        else
                        {
                            return -1;
                        }
                    }
                    rdr.Close();
                }

                return 0;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return 0;
        }
    }
}

/*
 * Reads and writes tblWorkers rows for IPoolBaseList, including the login fields and the four role
 * flags. The list query returns only identity and login columns, while the single-row query
 * returns every column. ReaderToObject's isItem flag chooses how much it reads to match. Commands
 * run on Constants.G_DBPool.SQLConnection, and exceptions are passed to
 * Constants.G_DBPool.RaiseOnTryError, so methods return false, an empty list or null instead of
 * throwing. T must be CWorker for the Convert.ChangeType casts.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolWorkers : IPoolBaseList
    {
        /// <summary>
        /// Exactly the columns ReaderToObject reads when isItem is false; reading any other column
        /// from this result would throw.
        /// </summary>
        private const string spGetWorkers = "SELECT Id, Email, Phone, Name, SurName, SecondName, WinAppLogin, WinAppActiv FROM tblWorkers";
        /// <summary>
        /// SELECT * supplies the extra columns read when isItem is true.
        /// </summary>
        private const string spGetWorkerItem = "SELECT * FROM tblWorkers WHERE Id = @ID";
        private const string spDeleteWorker = "DELETE FROM [dbo].[tblWorkers] WHERE Id = @Id";
        /// <summary>
        /// Only Name and WinAppActiv are supplied; the other columns get the table's defaults.
        /// </summary>
        private const string spAddNewWorker = "INSERT INTO [dbo].[tblWorkers] ( [Name], [WinAppActiv] ) VALUES (@Name, @WinAppActiv)";
        private const string spUpdateWorker = "UPDATE [dbo].[tblWorkers]  SET [Email] = @Email     ,[Phone] = @Phone     ,[Name] = @Name     ,[SurName] = @SurName     ,[SecondName] = @SecondName     ,[Country] = @Country     ,[City] = @City     ,[BirthDate] = @BirthDate     ,[Photo] = @Photo     ,[WinAppPassword] = @WinAppPassword     ,[WinAppLogin] = @WinAppLogin     ,[WinAppActiv] = @WinAppActiv     ,[RoleAdmin] = @RoleAdmin     ,[RoleMobile] = @RoleMobile     ,[RoleSelling] = @RoleSelling     ,[RoleFinance] = @RoleFinance WHERE Id = @Id";

        #region Methods

        public bool AddNewItem<T>(T item)
        {
            try
            {
                // The name ends in the current millisecond (0 to 999), so two new workers can
                // share a name. WinAppActiv false means a new worker starts inactive.
                CWorker worker = new CWorker()
                {
                    Name = $"New Worker {DateTime.Now.Millisecond}",
                    WinAppActiv = false
                };

                SqlCommand myCommand = new SqlCommand(spAddNewWorker, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = worker.Name ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@WinAppActiv", SqlDbType.Bit).Value = worker.WinAppActiv;

                myCommand.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        public bool DeleteItem(int itemId)
        {
            try
            {
                SqlCommand myCommand = new SqlCommand(spDeleteWorker, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = itemId;

                myCommand.ExecuteNonQuery();

                // True means the statement ran, even when no row had this Id.
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        public T GetItemById<T>(int id)
        {
            try
            {
                CWorker worker = new CWorker();

                SqlCommand myCommand = new SqlCommand(spGetWorkerItem, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    // With no matching row, the empty CWorker created above is returned, not null.
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        // True makes ReaderToObject read the full column set that SELECT *
                        // provides.
                        worker = ReaderToObject(rdr, true);
                    }
                    rdr.Close();
                }

                // ChangeType returns the object unchanged when T is CWorker. Any other T throws,
                // and the catch path then returns null for a class T.
                return (T)Convert.ChangeType(worker, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return (T)Convert.ChangeType(null, typeof(T));
        }

        public List<T> GetItems<T>()
        {
            try
            {
                List<CWorker> subBaseItemsList = new List<CWorker>();
                SqlCommand myCommand = new SqlCommand(spGetWorkers, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            // False keeps ReaderToObject to the columns of spGetWorkers. A row
                            // that fails to map is added as null.
                            CWorker itemBaseNode = ReaderToObject(rdr, false);
                            subBaseItemsList.Add(itemBaseNode);
                        }
                    }
                    rdr.Close();
                }
                // Works only for T equal to CWorker; otherwise the catch reports it and an empty
                // list is returned.
                return (List<T>)Convert.ChangeType(subBaseItemsList, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return new List<T>();
        }

        private CWorker ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                CWorker worker = new CWorker()
                {
                    Id = (int)rdr["Id"],
                    Email = (string)(rdr["Email"] == DBNull.Value ? null : rdr["Email"]),
                    Phone = (string)(rdr["Phone"] == DBNull.Value ? null : rdr["Phone"]),
                    Name = (string)(rdr["Name"] == DBNull.Value ? null : rdr["Name"]),
                    SurName = (string)(rdr["SurName"] == DBNull.Value ? null : rdr["SurName"]),
                    SecondName = (string)(rdr["SecondName"] == DBNull.Value ? null : rdr["SecondName"]),
                    WinAppLogin = (string)(rdr["WinAppLogin"] == DBNull.Value ? null : rdr["WinAppLogin"]),
                    WinAppActiv = (bool)rdr["WinAppActiv"]
                };

                // Country, City, BirthDate, Photo, WinAppPassword and the roles are read only for
                // a single item. For list entries they keep whatever CWorker starts with.
                if (isItem)
                {
                    worker.Country = (string)(rdr["Country"] == DBNull.Value ? null : rdr["Country"]);
                    worker.City = (string)(rdr["City"] == DBNull.Value ? null : rdr["City"]);
                    worker.BirthDate = rdr["BirthDate"] == DBNull.Value ? (DateTime?)null : (DateTime)rdr["BirthDate"];
                    worker.Photo = rdr["Photo"] == DBNull.Value ? null : (byte[])rdr["Photo"];
                    worker.WinAppPassword = (string)(rdr["WinAppPassword"] == DBNull.Value ? null : rdr["WinAppPassword"]);
                    // The role flags are cast directly, so a NULL role fails the whole row, which
                    // is reported and becomes null.
                    worker.RoleAdmin = (bool)rdr["RoleAdmin"];
                    worker.RoleMobile = (bool)rdr["RoleMobile"];
                    worker.RoleSelling = (bool)rdr["RoleSelling"];
                    worker.RoleFinance = (bool)rdr["RoleFinance"];
                }

                return worker;
            }
            catch (Exception ex)
            {
                // Any failed cast or missing column ends here, and the caller gets null for this
                // row.
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return null;
        }

        public bool UpdateItem<T>(T item)
        {
            try
            {
                // Another type leaves worker null; the NullReferenceException on the next line is
                // caught and false is returned.
                CWorker worker = item as CWorker;

                SqlCommand myCommand = new SqlCommand(spUpdateWorker, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                // Every column is overwritten. A worker taken from GetItems has not had Country,
                // City, BirthDate, Photo, WinAppPassword or the roles read, and whatever it holds
                // for them is written back. Pass a worker loaded through GetItemById.
                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = worker.Id;
                myCommand.Parameters.Add("@Email", SqlDbType.NVarChar).Value = worker.Email ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Phone", SqlDbType.NVarChar).Value = worker.Phone ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = worker.Name ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@SurName", SqlDbType.NVarChar).Value = worker.SurName ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@SecondName", SqlDbType.NVarChar).Value = worker.SecondName ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Country", SqlDbType.NVarChar).Value = worker.Country ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@City", SqlDbType.NVarChar).Value = worker.City ?? (object)DBNull.Value;
                // SqlDbType.DateTime accepts dates from 1753 onward. An earlier BirthDate, such as
                // DateTime.MinValue, makes the command fail, and the method returns false.
                myCommand.Parameters.Add("@BirthDate", SqlDbType.DateTime).Value = !worker.BirthDate.HasValue ? (object)DBNull.Value : worker.BirthDate;
                // A null Photo is stored as NULL; otherwise the byte array is sent as varbinary.
                myCommand.Parameters.Add("@Photo", SqlDbType.VarBinary).Value = worker.Photo ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@WinAppPassword", SqlDbType.NVarChar).Value = worker.WinAppPassword ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@WinAppLogin", SqlDbType.NVarChar).Value = worker.WinAppLogin ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@WinAppActiv", SqlDbType.Bit).Value = worker.WinAppActiv;
                myCommand.Parameters.Add("@RoleAdmin", SqlDbType.Bit).Value = worker.RoleAdmin;
                myCommand.Parameters.Add("@RoleMobile", SqlDbType.Bit).Value = worker.RoleMobile;
                myCommand.Parameters.Add("@RoleSelling", SqlDbType.Bit).Value = worker.RoleSelling;
                myCommand.Parameters.Add("@RoleFinance", SqlDbType.Bit).Value = worker.RoleFinance;

                myCommand.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        public bool CopyItem<T>(T item)
        {
            throw new NotImplementedException();
        }

        #endregion Methods
    }
}

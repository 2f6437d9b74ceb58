/*
 * Reads and updates rows of tblUsers as Teltatro.Shared.CUser objects behind the generic
 * IPoolBaseList contract. Every query runs on the single connection handed out by
 * Constants.G_DBPool.SQLConnection, so G_DBPool must be assigned before any call, and that getter
 * reopens the connection whenever it is not open. Exceptions raised inside the try blocks do not
 * reach the caller; they are passed to RaiseOnTryError and a fallback value is returned instead.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Pool;

namespace Teltatro.Pool.DBPool
{
    public class CPoolUsers : IPoolBaseList
    {
        /// <summary>
        /// The list query reads only five columns, so users from GetItems carry Id, Login, Email,
        /// Name and SurName, and all other properties stay as a new CUser sets them.
        /// </summary>
        private const string spGetUsers = "SELECT Id, Login, Email, Name, SurName  FROM tblUsers";
        private const string spGetUser = "SELECT * FROM tblUsers WHERE Id = @ID";
        private const string spUpdateUser = "UPDATE [dbo].[tblUsers]  SET [Login] =  @Login     ,[Email] = @Email     ,[Phone] = @Phone     ,[Name] = @Name     ,[SurName] = @SurName     ,[BirthDate] = @BirthDate     ,[Photo] = @Photo     ,[Country] = @Country     ,[City] = @City     ,[ActivateTime] = @ActivateTime     ,[CreateTime] = @CreateTime     ,[Enable] = @Enable WHERE Id = @Id";

        #region Interface implementation 
        // Get All users.
        public List<T> GetItems<T>()
        {
            try
            {
                var users = new List<Teltatro.Shared.CUser>();
                var cmd = new SqlCommand(spGetUsers, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                using (SqlDataReader rdr = cmd.ExecuteReader())
                {
                    // With no rows the loop is skipped and an empty list is returned, not null.
                    if (rdr.HasRows)
                    {

                        while (rdr.Read())
                        {
                            // Id and Login are cast directly, so a NULL in either throws and the
                            // whole call falls back to an empty list; the text columns map DBNull
                            // to null.
                            var _user = new Teltatro.Shared.CUser()
                            {
                                Id = (int)rdr["Id"],
                                Login = (string)rdr["Login"],
                                Email = (string?)(rdr["Email"] == DBNull.Value ? null : rdr["Email"]),
                                Name = (string?)(rdr["Name"] == DBNull.Value ? null : rdr["Name"]),
                                SurName = (string?)(rdr["SurName"] == DBNull.Value ? null : rdr["SurName"])
                            };

                            users.Add(_user);
                        }
                    }
                    rdr.Close();
                }
                // Convert.ChangeType returns the list unchanged when it is already a List<T>, so
                // this succeeds when T is Teltatro.Shared.CUser; for any other T it throws
                // InvalidCastException, the catch reports it and an empty List<T> is returned.
                return (List<T>)Convert.ChangeType(users, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return new List<T>();
        }
        public T GetItemById<T>(int id)
        {
            try
            {
                // Built up front so that an Id with no matching row returns this empty CUser
                // rather than null.
                var _user = new Teltatro.Shared.CUser();
                var cmd = new SqlCommand(spGetUser, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                // The id is sent as a typed parameter rather than joined into the SQL text.
                cmd.Parameters.Add("@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = cmd.ExecuteReader())
                {

                    if (rdr.HasRows)
                    {
                        // Only the first row is read; any further rows with the same Id are
                        // ignored.
                        rdr.Read();
                        _user = new Teltatro.Shared.CUser() { Id = (int)rdr["Id"], Login = (string)rdr["Login"] };
                        _user.Email = (string?)(rdr["Email"] == DBNull.Value ? null : rdr["Email"]);
                        _user.Phone = (string?)(rdr["Phone"] == DBNull.Value ? null : rdr["Phone"]);
                        _user.Name = (string?)(rdr["Name"] == DBNull.Value ? null : rdr["Name"]);
                        _user.SurName = (string?)(rdr["SurName"] == DBNull.Value ? null : rdr["SurName"]);
                        // BirthDate is kept as the column value's ToString() text, while
                        // CreateTime and ActivateTime stay DateTime?.
                        _user.BirthDate = rdr["BirthDate"] == DBNull.Value ? null : rdr["BirthDate"].ToString();
                        _user.Photo = (byte[]?)(rdr["Photo"] == DBNull.Value ? null : rdr["Photo"]);
                        _user.Country = (string?)(rdr["Country"] == DBNull.Value ? null : rdr["Country"]);
                        _user.City = (string?)(rdr["City"] == DBNull.Value ? null : rdr["City"]);
                        _user.CreateTime = (rdr["CreateTime"] == DBNull.Value ? (DateTime?)null : (DateTime?)rdr["CreateTime"]);
                        _user.ActivateTime = (rdr["ActivateTime"] == DBNull.Value ? (DateTime?)null : (DateTime?)rdr["ActivateTime"]);
                        // Enable has no DBNull check, so a NULL there throws and the caller gets
                        // the error fallback.
                        _user.Enable = (bool)rdr["Enable"];
                        rdr.Close();
                    }

                }
                return (T)Convert.ChangeType(_user, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return (T)Convert.ChangeType(null, typeof(T));
        }
        public bool AddNewItem<T>(T item)
        {
            throw new NotImplementedException();
        }
        public bool DeleteItem(int itemId)
        {
            throw new NotImplementedException();
        }
        public bool UpdateItem<T>(T item)
        {
            try
            {
                // An item that is not a CUser becomes null here, the Id read below then throws
                // NullReferenceException, and the method reports it and returns false.
                var _user = item as Shared.CUser;

                var cmd = new SqlCommand(spUpdateUser, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                cmd.Parameters.Add("@Id", SqlDbType.NVarChar).Value = _user!.Id;
                // Each nullable property is sent as DBNull.Value when null, because a parameter
                // whose Value is plain null is not sent as SQL NULL.
                cmd.Parameters.Add("@Login", SqlDbType.NVarChar).Value = _user.Login == null ? (object)DBNull.Value : _user.Login;
                cmd.Parameters.Add("@Email", SqlDbType.NVarChar).Value = _user.Email == null ? (object)DBNull.Value : _user.Email;
                cmd.Parameters.Add("@Phone", SqlDbType.NVarChar).Value = _user.Phone == null ? (object)DBNull.Value : _user.Phone;
                cmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = _user.Name == null ? (object)DBNull.Value : _user.Name;
                cmd.Parameters.Add("@SurName", SqlDbType.NVarChar).Value = _user.SurName == null ? (object)DBNull.Value : _user.SurName;
                cmd.Parameters.Add("@BirthDate", SqlDbType.DateTime).Value = _user.BirthDate == null ? (object)DBNull.Value : _user.BirthDate;
                cmd.Parameters.Add("@Photo", SqlDbType.VarBinary).Value = _user.Photo == null ? (object)DBNull.Value : _user.Photo;
                cmd.Parameters.Add("@Country", SqlDbType.NVarChar).Value = _user.Country == null ? (object)DBNull.Value : _user.Country;
                cmd.Parameters.Add("@City", SqlDbType.NVarChar).Value = _user.City == null ? (object)DBNull.Value : _user.City;
                cmd.Parameters.Add("@ActivateTime", SqlDbType.DateTime).Value = _user.ActivateTime == null ? (object)DBNull.Value : _user.ActivateTime;
                cmd.Parameters.Add("@CreateTime", SqlDbType.DateTime).Value = _user.CreateTime == null ? (object)DBNull.Value : _user.CreateTime;
                cmd.Parameters.Add("@Enable", SqlDbType.Bit).Value = _user.Enable;
                // Returns true once the statement runs, even when no row has that Id and nothing
                // changes.
                cmd.ExecuteNonQuery();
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
        #endregion
    }
}

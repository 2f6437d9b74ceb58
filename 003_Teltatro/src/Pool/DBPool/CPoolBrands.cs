/*
 * Loads every brand row from tblBrands as CBrand objects over the shared
 * Constants.G_DBPool.SQLConnection. Any failure is handed to RaiseOnTryError, and an empty list is
 * returned in its place.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolBrands : IPoolBaseList
    {
        /// <summary>
        /// Runs as plain text, so rows come back in whatever order the server returns them.
        /// </summary>
        const string spGetBrands = "SELECT * FROM tblBrands";
        public bool AddNewItem<T>(T item)
        {
            throw new NotImplementedException();
        }

        public bool DeleteItem(int itemId)
        {
            throw new NotImplementedException();
        }

        public T GetItemById<T>(int id)
        {
            throw new NotImplementedException();
        }

        public bool CopyItem<T>(T item)
        {
            throw new NotImplementedException();
        }

        public List<T> GetItems<T>()
        {
            try
            {
                // Only Id and Name are read from each row, so Images stays null.
                var list = new List<CBrand>();
                var command = new SqlCommand(spGetBrands, Constants.G_DBPool.SQLConnection);
                command.CommandType = CommandType.Text;
                using (var reader = command.ExecuteReader())
                {
                    // A table with no rows leaves the list empty and is not treated as an error.
                    if (reader.HasRows)
                        while (reader.Read())
                        {
                            var brand = new CBrand
                            {
                                Id = (int)reader["Id"],
                                Name = (string)reader["Name"],
                            };
                            list.Add(brand);
                        }
                    reader.Close();
                }
                // Convert.ChangeType returns the list unchanged only when T is CBrand.
                // List<CBrand> is not IConvertible, so any other T throws InvalidCastException,
                // which is caught below, and the call returns an empty list.
                return (List<T>)Convert.ChangeType(list, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return new List<T>();
        }

        public bool UpdateItem<T>(T item)
        {
            throw new NotImplementedException();
        }
    }
}

/*
 * Loads all catalog groups from tblCatalogsGroup as CCatalogsGroup objects, sorted by their
 * Ordering column, over the shared Constants.G_DBPool.SQLConnection. Failures go to
 * RaiseOnTryError and yield an empty list.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Pool.Models.Lists;

namespace Teltatro.Pool.DBPool
{
    public class CPoolCatalogsGroup : IPoolBaseList
    {
        const string spGetCatalogsGroup = "SELECT * FROM tblCatalogsGroup ORDER BY Ordering";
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

        public bool UpdateItem<T>(T item)
        {
            throw new NotImplementedException();
        }

        public List<T> GetItems<T>()
        {
            try
            {
                var list = new List<CCatalogsGroup>();
                var command = new SqlCommand(spGetCatalogsGroup, Constants.G_DBPool.SQLConnection);
                command.CommandType = CommandType.Text;
                using (var reader = command.ExecuteReader())
                {
                    // An empty table gives an empty list, not an error.
                    if (reader.HasRows)
                        while (reader.Read())
                        {
                            // A NULL Ordering becomes 999 on the object only after the server has
                            // sorted the rows, so it does not move the row within the list.
                            var group = new CCatalogsGroup
                            {
                                Id = (int)reader["Id"],
                                Name = (string)reader["Name"],
                                Ordering = (int)(reader["Ordering"] == DBNull.Value ? 999 : reader["Ordering"])
                            };
                            list.Add(group);
                        }
                    reader.Close();
                }
                // This succeeds only when T is CCatalogsGroup. List<CCatalogsGroup> is not
                // IConvertible, so another T throws InvalidCastException, and the catch returns an
                // empty list.
                return (List<T>)Convert.ChangeType(list, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return new List<T>();
        }
    }
}

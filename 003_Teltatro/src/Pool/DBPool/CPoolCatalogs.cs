/*
 * Reads and writes rows of tblCatalogs through the connection shared by Constants.G_DBPool, which
 * must already be open because no method here opens it. Each method builds a parameterised text
 * command and runs it. On an exception it reports the error through RaiseOnTryError and falls back
 * to false, an empty list or a converted null instead of rethrowing. Both read paths map rows
 * through ReaderToObject, and its isItem flag has to match the query that produced the row. Saving
 * turns IdGroup 0 into 1, which pairs with the read side turning a NULL IdGroup into 0.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;

namespace Teltatro.Pool.DBPool
{
    public class CPoolCatalogs : IPoolBaseList
    {
        /// <summary>
        /// Rows with Id 0 or 1 are left out of the list, but the single-row query has no such
        /// filter, so GetItemById can still load them.
        /// </summary>
        private const string spGetCatalogs = "SELECT Id, IdGroup, Caption, CaptionImage, Overview  FROM tblCatalogs WHERE Id > 1";
        /// <summary>
        /// SELECT * supplies the Body, Images and IsActive columns, which ReaderToObject reads only
        /// when isItem is true.
        /// </summary>
        private const string spGetCatalogItem = "SELECT * FROM tblCatalogs WHERE Id = @ID";
        private const string spDeleteCatalog = "DELETE FROM [dbo].[tblCatalogs] WHERE Id = @Id";
        private const string spAddNewCatalog = "INSERT INTO[dbo].[tblCatalogs]  ( [Caption], [IsActive] ) VALUES (@Caption, @IsActive)";
        private const string spUpdateCatalog = "UPDATE [dbo].[tblCatalogs]  SET [Caption] =  @Caption     ,[IdGroup] = @IdGroup     ,[CaptionImage] = @CaptionImage     ,[Images] = @Images     ,[Overview] = @Overview     ,[Body] = @Body     ,[IsActive] = @IsActive WHERE Id = @Id";
        /// <summary>
        /// COUNT always yields exactly one row, even when no product matches, so CheckProducts
        /// reads that single row without a loop.
        /// </summary>
        private const string spCheckProductFromCatalog = "SELECT COUNT(Id) AS isexist FROM [DALDEVIK].[dbo].[tblProducts]  WHERE IdCatalog = @Id";

        #region Methods

        /// <summary>
        /// Inserts a placeholder catalog whose caption ends in the current millisecond (0 to 999).
        /// A call at 12:00:00.437 stores "New Catalog 437". IsActive false keeps the row inactive
        /// until it is updated, and the other columns take the table defaults.
        /// </summary>
        public bool AddNewItem<T>(T item)
        {
            try
            {
                Shared.CCatalog catalog = new Shared.CCatalog()
                {
                    Caption = $"New Catalog {DateTime.Now.Millisecond}",
                    IsActive = false
                };

                SqlCommand myCommand = new SqlCommand(
                    spAddNewCatalog, Constants.G_DBPool.SQLConnection)
                {
                    CommandType = CommandType.Text
                };

                myCommand.Parameters.Add("@Caption", SqlDbType.NVarChar).Value = catalog.Caption ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = catalog.IsActive;

                myCommand.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        /// <summary>
        /// Returns true only when the count is 0, meaning no product points at this catalog. A
        /// count of 3 gives false, and so does a failed query, so false covers both outcomes.
        /// </summary>
        public bool CheckProducts(int itemId)
        {
            try
            {
                int isexist = 0;
                SqlCommand myCommand = new SqlCommand(
                            spCheckProductFromCatalog, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add(
                    "@ID", SqlDbType.Int).Value = itemId;

                // The open reader occupies the shared connection, so it must be closed before
                // another command runs on that connection.
                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        rdr.Read();
                        isexist = (int)rdr["isexist"];
                    }
                    rdr.Close();
                }

                return isexist == 0;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        /// <summary>
        /// The affected-row count is not examined, so an Id with no matching row still returns
        /// true. Only an exception gives false.
        /// </summary>
        public bool DeleteItem(int itemId)
        {
            try
            {
                SqlCommand myCommand = new SqlCommand(
                            spDeleteCatalog, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add(
                    "@Id", SqlDbType.Int).Value = itemId;

                myCommand.ExecuteNonQuery();

                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return false;
        }

        /// <summary>
        /// If no row matches, the empty CCatalog created first is returned rather than null. T is
        /// expected to be Shared.CCatalog for the conversion.
        /// </summary>
        public T GetItemById<T>(int id)
        {
            try
            {
                Shared.CCatalog catalog = new Shared.CCatalog();

                SqlCommand myCommand = new SqlCommand(
                        spGetCatalogItem, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add(
                    "@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        catalog = ReaderToObject(rdr, true);
                    }
                    rdr.Close();
                }

                return (T)Convert.ChangeType(catalog, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            // Reached only after an error. For a reference type T, Convert.ChangeType turns null
            // into null.
            return (T)Convert.ChangeType(null, typeof(T));
        }

        /// <summary>
        /// List&lt;Shared.CCatalog&gt; is not IConvertible, so the conversion succeeds only when T
        /// is exactly Shared.CCatalog. Any other T throws, the error is reported, and an empty list
        /// comes back.
        /// </summary>
        public List<T> GetItems<T>()
        {
            try
            {
                List<Shared.CCatalog> subBaseItemsList = new List<Shared.CCatalog>();
                SqlCommand myCommand = new SqlCommand(spGetCatalogs, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            // Passing false keeps ReaderToObject away from the columns that the
                            // list query does not select, since reading them would throw.
                            Shared.CCatalog itemBaseNode = ReaderToObject(rdr, false);
                            subBaseItemsList.Add(itemBaseNode);
                        }
                    }
                    rdr.Close();
                }
                return (List<T>)Convert.ChangeType(subBaseItemsList, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return new List<T>();
        }

        /// <summary>
        /// A NULL IdGroup becomes 0, and a NULL Overview or CaptionImage becomes null. Id and
        /// Caption are cast directly and must hold values. A failed cast is reported and null is
        /// returned.
        /// </summary>
        private Shared.CCatalog ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                Shared.CCatalog catalog = new Shared.CCatalog()
                {
                    Id = (int)rdr["Id"],
                    IdGroup = (int)(rdr["IdGroup"] == DBNull.Value ? 0 : rdr["IdGroup"]),
                    Caption = (string)rdr["Caption"],
                    Overview = (string)(rdr["Overview"] == DBNull.Value ? null : rdr["Overview"]),
                    CaptionImage = (string)(rdr["CaptionImage"] == DBNull.Value ? null : rdr["CaptionImage"])
                };

                // Body, Images and IsActive come only from the SELECT * result of GetItemById.
                // IsActive must not be NULL.
                if (isItem)
                {
                    catalog.Body = (string)(rdr["Body"] == DBNull.Value ? null : rdr["Body"]);
                    catalog.Images = rdr["Images"] == DBNull.Value ? null : (string)rdr["Images"];
                    catalog.IsActive = (bool)(rdr["IsActive"]);
                }

                return catalog;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return null;
        }

        /// <summary>
        /// Writes all editable columns of the catalog with the matching Id, and null strings go in
        /// as SQL NULL. If item is not a CCatalog, the as-cast yields null, the next line throws,
        /// and the method returns false.
        /// </summary>
        public bool UpdateItem<T>(T item)
        {
            try
            {
                Shared.CCatalog catalog = item as Shared.CCatalog;
                // A catalog read with a NULL IdGroup comes back as 0, so after one save it belongs
                // to group 1.
                catalog.IdGroup = catalog.IdGroup == 0 ? 1 : catalog.IdGroup;

                SqlCommand myCommand = new SqlCommand(
                        spUpdateCatalog, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = catalog.Id;
                myCommand.Parameters.Add("@IdGroup", SqlDbType.Int).Value = catalog.IdGroup;
                myCommand.Parameters.Add("@CaptionImage", SqlDbType.NVarChar).Value = catalog.CaptionImage ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Images", SqlDbType.NVarChar).Value = catalog.Images ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Caption", SqlDbType.NVarChar).Value = catalog.Caption ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Overview", SqlDbType.NVarChar).Value = catalog.Overview ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Body", SqlDbType.NVarChar).Value = catalog.Body ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = catalog.IsActive;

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

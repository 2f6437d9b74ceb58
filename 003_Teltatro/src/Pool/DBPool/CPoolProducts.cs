/*
 * Reads and writes tblProducts rows for IPoolBaseList, each product paired with its brand's name
 * through a join. All methods run text commands on Constants.G_DBPool.SQLConnection. Exceptions
 * are passed to Constants.G_DBPool.RaiseOnTryError, and the method returns false, an empty list or
 * null instead. Both read methods map rows through ReaderToObject, and T must be CProduct for
 * their Convert.ChangeType casts to succeed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolProducts : IPoolBaseList
    {
        // The brand name comes with each product for the list; products without a brand stay listed.
        private const string spGetProducts = "SELECT P.Id, P.Name, P.IdBrand, P.IdCatalog, B.Name as TBrands_Name FROM tblProducts AS P LEFT JOIN tblBrands AS B ON P.IdBrand = B.Id";
        /// <summary>
        /// The same join narrowed to one Id, so a single product has the same columns as a list
        /// entry.
        /// </summary>
        private const string spGetProductItem = spGetProducts + " WHERE P.Id = @ID";
        private const string spDeleteProduct = "DELETE FROM [dbo].[tblProducts] WHERE Id = @Id";
        /// <summary>
        /// Only Name is supplied; IdBrand and IdCatalog are left to the table's defaults.
        /// </summary>
        private const string spAddNewProduct = "INSERT INTO [dbo].[tblProducts] ( [Name] ) VALUES (@Name)";
        private const string spUpdateProduct = "UPDATE [dbo].[tblProducts]  SET [Name] = @Name     ,[IdBrand] = @IdBrand     ,[IdCatalog] = @IdCatalog WHERE Id = @Id";

        #region Methods

        public bool AddNewItem<T>(T item)
        {
            try
            {
                // The name ends in the current millisecond (0 to 999), so two new products can
                // share a name.
                CProduct product = new CProduct()
                {
                    Name = $"New Product {DateTime.Now.Millisecond}"
                };

                SqlCommand myCommand = new SqlCommand(spAddNewProduct, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = product.Name ?? (object)DBNull.Value;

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
                SqlCommand myCommand = new SqlCommand(spDeleteProduct, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = itemId;

                myCommand.ExecuteNonQuery();

                // True means the statement ran, whether or not a row with this Id existed.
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
                CProduct product = new CProduct();

                SqlCommand myCommand = new SqlCommand(spGetProductItem, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    // With no matching row, the empty CProduct created above is returned, not
                    // null.
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        product = ReaderToObject(rdr, true);
                    }
                    rdr.Close();
                }

                // ChangeType returns the object unchanged when T is CProduct. For another T it
                // throws, and the catch path returns null for a class T.
                return (T)Convert.ChangeType(product, typeof(T));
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
                List<CProduct> subBaseItemsList = new List<CProduct>();
                SqlCommand myCommand = new SqlCommand(spGetProducts, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            // A row that fails to map is added as a null entry.
                            CProduct itemBaseNode = ReaderToObject(rdr, false);
                            subBaseItemsList.Add(itemBaseNode);
                        }
                    }
                    rdr.Close();
                }
                // Succeeds only when T is CProduct; otherwise the catch reports it and an empty
                // list is returned.
                return (List<T>)Convert.ChangeType(subBaseItemsList, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return new List<T>();
        }

        private CProduct ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                // Name is cast without a DBNull check, so a NULL name fails here and the row maps
                // to null through the catch. NULL brand or catalog ids become 0.
                CProduct product = new CProduct()
                {
                    Id = (int)rdr["Id"],
                    Name = (string)rdr["Name"],
                    IdBrand = (int)(rdr["IdBrand"] == DBNull.Value ? 0 : rdr["IdBrand"]),
                    IdCatalog = (int)(rdr["IdCatalog"] == DBNull.Value ? 0 : rdr["IdCatalog"])
                };

                // With the LEFT JOIN, a product whose IdBrand matches no brand reads NULL here and
                // gets a null brand name.
                product.TBL_Brands.Name = (string)(rdr["TBrands_Name"] == DBNull.Value ? null : rdr["TBrands_Name"]);

                return product;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return null;
        }

        public bool UpdateItem<T>(T item)
        {
            try
            {
                // Another type leaves product null; the NullReferenceException that follows is
                // caught and false is returned.
                CProduct product = item as CProduct;

                SqlCommand myCommand = new SqlCommand(spUpdateProduct, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = product.Id;
                myCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = product.Name ?? (object)DBNull.Value;
                // The ids are sent as they are, so a product read with a NULL brand or catalog is
                // saved with 0.
                myCommand.Parameters.Add("@IdBrand", SqlDbType.Int).Value = product.IdBrand;
                myCommand.Parameters.Add("@IdCatalog", SqlDbType.Int).Value = product.IdCatalog;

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

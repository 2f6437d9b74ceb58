/*
 * Reads and writes tblArticles rows for IPoolBaseList, each article paired with its product's name
 * through a join. Every method runs a text SqlCommand on Constants.G_DBPool.SQLConnection, which
 * App creates at startup. Exceptions go to Constants.G_DBPool.RaiseOnTryError instead of being
 * thrown, so callers get false, an empty list or null back. GetItemById and GetItems map rows
 * through ReaderToObject, and T must be CArticle for their Convert.ChangeType casts to succeed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolArticles : IPoolBaseList
    {
        // The product name comes with each article for the list; articles without a product stay listed.
        private const string spGetArticles = "SELECT A.Id, A.ISBN, A.IdProduct, P.Name as TProducts_Name FROM tblArticles AS A LEFT JOIN tblProducts AS P ON A.IdProduct = P.Id";
        /// <summary>
        /// The same join narrowed to one Id, so a single article carries the same columns as a list
        /// entry.
        /// </summary>
        private const string spGetArticleItem = spGetArticles + " WHERE A.Id = @ID";
        private const string spDeleteArticle = "DELETE FROM [dbo].[tblArticles] WHERE Id = @Id";
        /// <summary>
        /// Only ISBN is supplied; IdProduct is left to the table's default.
        /// </summary>
        private const string spAddNewArticle = "INSERT INTO [dbo].[tblArticles] ( [ISBN] ) VALUES (@ISBN)";
        private const string spUpdateArticle = "UPDATE [dbo].[tblArticles]  SET [ISBN] = @ISBN     ,[IdProduct] = @IdProduct WHERE Id = @Id";

        #region Methods

        public bool AddNewItem<T>(T item)
        {
            try
            {
                // The text ends in the current millisecond (0 to 999), so two new rows can get the
                // same ISBN.
                CArticle article = new CArticle()
                {
                    ISBN = $"New Article {DateTime.Now.Millisecond}"
                };

                SqlCommand myCommand = new SqlCommand(spAddNewArticle, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@ISBN", SqlDbType.NVarChar).Value = article.ISBN ?? (object)DBNull.Value;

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
                SqlCommand myCommand = new SqlCommand(spDeleteArticle, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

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
                CArticle article = new CArticle();

                SqlCommand myCommand = new SqlCommand(spGetArticleItem, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    // With no matching row, the empty CArticle created above is returned rather
                    // than null.
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        article = ReaderToObject(rdr, true);
                    }
                    rdr.Close();
                }

                // ChangeType hands back the object itself when T is CArticle. Any other T throws,
                // and the catch leads to the return below, which gives null for a class T.
                return (T)Convert.ChangeType(article, typeof(T));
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
                List<CArticle> subBaseItemsList = new List<CArticle>();
                SqlCommand myCommand = new SqlCommand(spGetArticles, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            // A row that fails to map comes back null from ReaderToObject and is
                            // still added to the list.
                            CArticle itemBaseNode = ReaderToObject(rdr, false);
                            subBaseItemsList.Add(itemBaseNode);
                        }
                    }
                    rdr.Close();
                }
                // The cast succeeds only when T is CArticle; otherwise the catch reports it and an
                // empty list is returned.
                return (List<T>)Convert.ChangeType(subBaseItemsList, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return new List<T>();
        }

        private CArticle ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                CArticle article = new CArticle()
                {
                    Id = (int)rdr["Id"],
                    ISBN = (string)(rdr["ISBN"] == DBNull.Value ? null : rdr["ISBN"]),
                    IdProduct = rdr["IdProduct"] == DBNull.Value ? (int?)null : (int)rdr["IdProduct"]
                };

                // Because of the LEFT JOIN, an article with no matching product has NULL here,
                // which becomes a null name.
                article.TBL_Product.Name = (string)(rdr["TProducts_Name"] == DBNull.Value ? null : rdr["TProducts_Name"]);

                return article;
            }
            catch (Exception ex)
            {
                // A failed cast or missing column is reported here, and the row maps to null.
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return null;
        }

        public bool UpdateItem<T>(T item)
        {
            try
            {
                // Any other type leaves article null; the NullReferenceException on the next lines
                // is caught and the method returns false.
                CArticle article = item as CArticle;

                SqlCommand myCommand = new SqlCommand(spUpdateArticle, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.Int).Value = article.Id;
                myCommand.Parameters.Add("@ISBN", SqlDbType.NVarChar).Value = article.ISBN ?? (object)DBNull.Value;
                // A null IdProduct is stored as NULL.
                myCommand.Parameters.Add("@IdProduct", SqlDbType.Int).Value = !article.IdProduct.HasValue ? (object)DBNull.Value : article.IdProduct;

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

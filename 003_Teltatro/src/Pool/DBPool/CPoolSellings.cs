/*
 * Loads sale records from tblSellings joined with their user, article, product and state rows. It
 * returns either a summary list or one detailed record that adds phone, CheckPhoto, brand and the
 * catalog image data. Both queries alias joined columns with table-prefixed names, which
 * ReaderToObject copies into the nested TBL_ objects of CSelling. Its isItem flag may be true only
 * with the detailed query, which alone has the extra columns. All joins are inner, so a sale
 * lacking any joined row is left out. Errors are reported through RaiseOnTryError and replaced by
 * an empty list or null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolSellings : IPoolBaseList
    {
        // Получение товаров проданных контентом.
        private const string spGetSellings = "SELECT  S.Id, S.DateOfSale,                                                   \t\tST.Text_Ru as TSellingState_Text,                                             U.Name as TUsers_Name,                                                        U.SurName as TUsers_SurName,                                           \t\tA.ISBN as TArticles_ISBN,                                              \t\tP.Name as TProducts_Name                                                                                                                             FROM  tblSellings AS S INNER JOIN                                                   tblUsers AS U ON S.IdUser = U.Id INNER JOIN                                   tblArticles AS A ON S.IdArticle = A.Id INNER JOIN                             tblProducts AS P ON A.IdProduct = P.Id INNER JOIN                             tblSellingState AS ST ON S.IdState = ST.Id                              ";

        /// <summary>
        /// The file row is matched through the catalog's CaptionImage, so TFiles_Data holds that
        /// catalog's image. If any joined row is missing, no row comes back and GetItemById returns
        /// an empty CSelling.
        /// </summary>
        private const string spGetSelling = "SELECT S.Id, S.DateOfSale,                                                           ST.Text_Ru as TSellingState_Text,                                             S.CheckPhoto,                                                                 U.Name as TUsers_Name,                                                        U.SurName as TUsers_SurName,                                                  U.Phone as TUsers_Phone,                                               \t\tA.ISBN as TArticles_ISBN,                                              \t\tP.Name as TProducts_Name,                                                     B.Name as TBrands_Name,                                                       F.Data as TFiles_Data                                                                                                                                FROM  tblSellings AS S INNER JOIN                                                   tblUsers AS U ON S.IdUser = U.Id INNER JOIN                                   tblArticles AS A ON S.IdArticle = A.Id INNER JOIN                             tblProducts AS P ON A.IdProduct = P.Id INNER JOIN                             tblBrands AS B ON P.IdBrand = B.Id INNER JOIN                                 tblCatalogs AS C ON P.IdCatalog = C.Id INNER JOIN                             tblFiles AS F ON C.CaptionImage = F.Id INNER JOIN                             tblSellingState AS ST ON S.IdState = ST.Id                                                                                                            WHERE S.Id = @ID                                                              ";

        #region Methods

        public bool AddNewItem<T>(T item)
        {
            return false;
        }

        public bool DeleteItem(int itemId)
        {
            return false;
        }

        public bool UpdateItem<T>(T item)
        {
            return false;
        }

        public bool CopyItem<T>(T item)
        {
            return false;
        }

        /// <summary>
        /// When the Id matches nothing, the empty CSelling created first is returned. T is expected
        /// to be Shared.CSelling for the conversion.
        /// </summary>
        public T GetItemById<T>(int id)
        {
            try
            {
                Shared.CSelling sale = new Shared.CSelling();

                SqlCommand myCommand = new SqlCommand(spGetSelling, Constants.G_DBPool.SQLConnection)
                {
                    CommandType = CommandType.Text
                };

                myCommand.Parameters.Add(
                    "@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        sale = ReaderToObject(rdr, true);

                        // This close covers only the found case; the using block disposes the
                        // reader either way.
                        rdr.Close();
                    }
                }

                return (T)Convert.ChangeType(sale, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return (T)Convert.ChangeType(null, typeof(T));
        }

        /// <summary>
        /// Returns every sale without filtering, and the result converts to List&lt;T&gt; only when
        /// T is Shared.CSelling.
        /// </summary>
        public List<T> GetItems<T>()
        {
            try
            {
                List<Shared.CSelling> subBaseItemsList = new List<Shared.CSelling>();
                SqlCommand myCommand = new SqlCommand(spGetSellings, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            Shared.CSelling itemBaseNode = ReaderToObject(rdr, false);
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
        /// Columns cast without a DBNull check must not be NULL: user name, ISBN, product name,
        /// state text and, for a single item, brand name. A NULL in any of them makes the cast
        /// fail, so the error is reported and null is returned.
        /// </summary>
        private Shared.CSelling ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                // DateOfSale is kept as the string form of the column value, not as a date.
                Shared.CSelling sale = new Shared.CSelling()
                {
                    Id = (int)rdr["Id"],
                    DateOfSale = rdr["DateOfSale"] == DBNull.Value ? null : rdr["DateOfSale"].ToString(),
                };

                // CheckPhoto exists only in the single-sale query, so list rows skip it, since
                // reading it from the list reader would throw.
                if (isItem)
                {
                    sale.CheckPhoto = rdr["CheckPhoto"] == DBNull.Value ? null : (byte[])rdr["CheckPhoto"];
                }

                sale.TBL_User.Name = (string)rdr["TUsers_Name"];
                sale.TBL_User.SurName = rdr["TUsers_SurName"] == DBNull.Value ? null : (string)(rdr["TUsers_SurName"]);

                if (isItem)
                {
                    sale.TBL_User.Phone = rdr["TUsers_Phone"] == DBNull.Value ? null : (string)rdr["TUsers_Phone"];
                }

                sale.TBL_Article.ISBN = (string)rdr["TArticles_ISBN"];
                sale.TBL_Article.TBL_Product.Name = (string)rdr["TProducts_Name"];

                // Brand name and file data likewise come only from the detailed query.
                if (isItem)
                {
                    sale.TBL_Article.TBL_Brand.Name = (string)rdr["TBrands_Name"];
                    sale.TBL_Article.TBL_File.Data = rdr["TFiles_Data"] == DBNull.Value ? null : (byte[])rdr["TFiles_Data"];
                }

                sale.TBL_SellingState.Text = (string)rdr["TSellingState_Text"];

                return sale;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return null;
        }

        #endregion Methods
    }
}

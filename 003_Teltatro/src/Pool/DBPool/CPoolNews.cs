/*
 * Reads and writes rows of tblNews through the open connection shared by Constants.G_DBPool. It
 * uses parameterised text commands, and errors are reported through RaiseOnTryError and replaced
 * by false, an empty list or null. ReaderToObject maps rows to CNews, and its isItem flag adds
 * Overview and the three dates, which only the single-row query selects. The list has no Id
 * filter, so it includes inactive items.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using Teltatro.Pool.Properties;
using Teltatro.Shared;

namespace Teltatro.Pool.DBPool
{
    public class CPoolNews : IPoolBaseList
    {
        /// <summary>
        /// Overview and the date columns are not selected here, so list items never load them.
        /// </summary>
        private const string spGetNews = "SELECT Id, Caption, Body, CaptionImage, IsActive  FROM tblNews";
        private const string spGetNewsItem = "SELECT * FROM tblNews WHERE Id = @ID";
        private const string spDeleteNews = "DELETE FROM [dbo].[tblNews] WHERE Id = @Id";
        private const string spAddNewNews = "INSERT INTO[dbo].[tblNews] ( [Caption], [IsActive], [Body], [DateFrom], [DateTo], [DatePublic]) VALUES (@Caption, @IsActive,  @Body, @DtmNow, @DtmNow, @DtmNow)";
        private const string spUpdateNews = "UPDATE [dbo].[tblNews]  SET [Caption] =  @Caption     ,[Overview] = @Overview     ,[Body] = @Body     ,[DateFrom] = @DateFrom     ,[DateTo] = @DateTo     ,[DatePublic] = @DatePublic     ,[CaptionImage] = @CaptionImage     ,[IsActive] = @IsActive WHERE Id = @Id";

        #region Methods

        /// <summary>
        /// Inserts a placeholder item: the caption ends in the current millisecond (for example
        /// "New News 58"), the item is inactive, and the body is the resource text. Overview and
        /// CaptionImage take the table defaults.
        /// </summary>
        public bool AddNewItem<T>(T item)
        {
            try
            {
                CNews news = new CNews()
                {
                    Caption = $"New News {DateTime.Now.Millisecond}",
                    IsActive = false
                };

                SqlCommand myCommand = new SqlCommand(spAddNewNews, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Caption", SqlDbType.NVarChar).Value =  news.Caption ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Body", SqlDbType.NVarChar).Value = Resources.New;   // CNews - не задается.
                myCommand.Parameters.Add("@DtmNow", SqlDbType.DateTime).Value = DateTime.Now;   // Заполнение полей даты согласно таблицы.
                myCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = news.IsActive; 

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
        /// The affected-row count is ignored, so a missing Id still returns true. Only an exception
        /// from the command gives false.
        /// </summary>
        public bool DeleteItem(int itemId)
        {
            try
            {
                SqlCommand myCommand = new SqlCommand(
                        spDeleteNews, Constants.G_DBPool.SQLConnection)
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
        /// Without a matching row, the empty CNews created above is returned rather than null.
        /// </summary>
        public T GetItemById<T>(int id)
        {
            try
            {
                CNews news = new CNews();

                SqlCommand myCommand = new SqlCommand(
                        spGetNewsItem, Constants.G_DBPool.SQLConnection)
                { CommandType = CommandType.Text };

                myCommand.Parameters.Add(
                    "@ID", SqlDbType.Int).Value = id;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        rdr.Read();

                        news = ReaderToObject(rdr, true);
                    }

                    rdr.Close();
                }

                return (T)Convert.ChangeType(news, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }

            return (T)Convert.ChangeType(null, typeof(T));
        }

        /// <summary>
        /// The conversion to List&lt;T&gt; succeeds only when T is CNews, because List&lt;CNews&gt;
        /// is not IConvertible.
        /// </summary>
        public List<T> GetItems<T>()
        {
            try
            {
                List<CNews> subBaseItemsList = new List<CNews>();
                SqlCommand myCommand = new SqlCommand(spGetNews, Constants.G_DBPool.SQLConnection);
                myCommand.CommandType = CommandType.Text;

                using (SqlDataReader rdr = myCommand.ExecuteReader())
                {
                    if (rdr.HasRows)
                    {
                        while (rdr.Read())
                        {
                            CNews itemBaseNode = ReaderToObject(rdr, false);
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
        /// Id and IsActive are cast without DBNull checks and must hold values. Any failed cast is
        /// reported and null is returned.
        /// </summary>
        private  CNews ReaderToObject(SqlDataReader rdr, bool isItem)
        {
            try
            {
                CNews news = new CNews()
                {
                    Id = (int)rdr["Id"],
                    IsActive = (bool)rdr["IsActive"],
                    Caption = (string)(rdr["Caption"] == DBNull.Value ? null : rdr["Caption"]),
                    Body = (string)(rdr["Body"] == DBNull.Value ? null : rdr["Body"]),
                    CaptionImage = (string)(rdr["CaptionImage"] == DBNull.Value ? null : rdr["CaptionImage"]),
                };

                if (isItem)
                {
                    // A NULL Overview becomes an empty string, unlike the other text columns.
                    // After UpdateItem, the column then holds an empty string instead of NULL.
                    news.Overview = (string)(rdr["Overview"] == DBNull.Value ? string.Empty: rdr["Overview"]);
                    // Unboxing to DateTime? works both for a boxed DateTime and for the null
                    // branch.
                    news.DateFrom = (DateTime?)(rdr["DateFrom"] == DBNull.Value ? null : rdr["DateFrom"]);
                    news.DateTo = (DateTime?)(rdr["DateTo"] == DBNull.Value ? null : rdr["DateTo"]);
                    news.DatePublic = (DateTime?)(rdr["DatePublic"] == DBNull.Value ? null : rdr["DatePublic"]);
                }

                return news;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            
            return null;
        }

        /// <summary>
        /// Saves every editable field of the item with the matching Id. If item is not a CNews, the
        /// as-cast yields null, the next line throws, and the method returns false.
        /// </summary>
        public bool UpdateItem<T>(T item)
        {
            try
            {
                CNews news = item as CNews;

                SqlCommand myCommand = new SqlCommand(spUpdateNews, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };

                myCommand.Parameters.Add("@Id", SqlDbType.NVarChar).Value = news.Id;
                myCommand.Parameters.Add("@Caption", SqlDbType.NVarChar).Value = news.Caption ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Overview", SqlDbType.NVarChar).Value = news.Overview ?? (object)DBNull.Value;
                myCommand.Parameters.Add("@Body", SqlDbType.NVarChar).Value = news.Body ?? (object)DBNull.Value;
                // Nullable dates without a value are sent as DBNull, so the column is stored as
                // NULL.
                myCommand.Parameters.Add("@DateFrom", SqlDbType.DateTime).Value = !news.DateFrom.HasValue ? (object)DBNull.Value : news.DateFrom;
                myCommand.Parameters.Add("@DateTo", SqlDbType.DateTime).Value = !news.DateTo.HasValue ? (object)DBNull.Value : news.DateTo;
                myCommand.Parameters.Add("@DatePublic", SqlDbType.DateTime).Value = !news.DatePublic.HasValue ? (object)DBNull.Value : news.DatePublic;
                // Unlike the text fields above, an empty CaptionImage is also stored as NULL, so
                // "" and null save the same way.
                myCommand.Parameters.Add("@CaptionImage", SqlDbType.NVarChar).Value = string.IsNullOrEmpty(news.CaptionImage) ? (object)DBNull.Value : news.CaptionImage;
                myCommand.Parameters.Add("@IsActive", SqlDbType.Bit).Value = news.IsActive;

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

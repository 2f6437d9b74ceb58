namespace Teltatro.Pool.DBPool
{
    /// <summary>
    /// Provides static methodes for establish connection to SQL server.
    /// </summary>
    public static class Constants
    {
        #region 
        /// <summary>
        /// DBHelper.InitConnection builds the connection from these values; set them before the
        /// first connection.
        /// </summary>
        public static string GStr_DataSource = "db.example";

        public static string GStr_UserID = "<user-id>";
        public static string GStr_Password = "<password>";
        public static string GStr_InitialCatalog = "<database>";
        #endregion
        /// <summary>
        /// Must be set before any CPoolUsers call, since every query reads its connection from
        /// here.
        /// </summary>
        public static DBHelper? G_DBPool;
    }
}

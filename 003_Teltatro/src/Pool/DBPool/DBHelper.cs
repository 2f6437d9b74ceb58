/*
 * Owns the one SqlConnection that the pool classes share and opens it on demand. SQLConnection
 * calls InitConnection whenever the connection is null or not open. InitConnection first checks
 * for an active network adapter, then builds the connection string from the static Constants
 * fields and opens it. Errors are not thrown to callers but raised through OnTryError, so errors
 * raised before a handler is attached are lost.
 */
using Teltatro.Pool;

using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Net.NetworkInformation;

namespace Teltatro.Pool.DBPool
{
    /// <summary>
    /// Provides connection to SQL server and save access to db.
    /// </summary>
    public class DBHelper
    {
        #region
        /// <summary>
        /// Null until the first InitConnection that gets past the network check; replaced by a new
        /// connection on each reopen.
        /// </summary>
        private SqlConnection _cnn;

        /// <summary>
        /// Receives the exceptions caught here and those CPoolUsers passes to RaiseOnTryError; with
        /// no subscriber they are dropped.
        /// </summary>
        public event EventHandler<Exception>? OnTryError;
        #endregion

        #region Constructor
        public DBHelper()
        {
        }
        /// <summary>
        /// Rise Error event.
        /// </summary>
        /// <param name="ex">Error description</param>
        public void RaiseOnTryError(Exception ex)
        {
            OnTryError?.Invoke(this, ex);
        }
        /// <summary>
        /// Create Connection from override Propertise.
        /// </summary>
        public void InitConnection()
        {
            try
            {
                if (IsAvailableNetworkActive())
                {
                    SqlConnectionStringBuilder connectionStringBuilder = new SqlConnectionStringBuilder();
                    connectionStringBuilder.DataSource = Constants.GStr_DataSource;
                    connectionStringBuilder.UserID = Constants.GStr_UserID;
                    connectionStringBuilder.Password = Constants.GStr_Password;
                    connectionStringBuilder.InitialCatalog = Constants.GStr_InitialCatalog;
                    _cnn = new SqlConnection(connectionStringBuilder.ConnectionString);
                    _cnn.Open();
                    // Any state other than Open after Open() is turned into an exception so it
                    // reaches the same OnTryError path.
                    if (_cnn.State != ConnectionState.Open)
                        throw new Exception("No Connection to DataBase!");
                }
                else
                    throw new Exception("No Internet Connection!");
            }
            catch (Exception ex)
            {
                OnTryError?.Invoke(this, ex);
            }
        }
        public SqlConnection SQLConnection
        {
            get
            {
                if (_cnn == null || _cnn.State != ConnectionState.Open) InitConnection();

                // If reopening failed, this returns the previous connection object, or null on a
                // first failure, and the caller's command then fails inside its own try block.
                return _cnn;
            }
        }
        /// <summary>
        /// True only when some adapter is Up, is neither tunnel nor loopback, and has both received
        /// and sent IPv4 bytes; for example, an up Ethernet adapter with 0 bytes sent does not
        /// count. Exceptions are reported and give false.
        /// </summary>
        bool IsAvailableNetworkActive()
        {
            try
            {
                // only recognizes changes related to Internet adapters
                if (NetworkInterface.GetIsNetworkAvailable())
                {
                    // However, this will include all adapters -- filter by opstatus and activity
                    NetworkInterface[] interfaces = NetworkInterface.GetAllNetworkInterfaces();
                    return (from face in interfaces
                            where face.OperationalStatus == OperationalStatus.Up
                            where (face.NetworkInterfaceType != NetworkInterfaceType.Tunnel) && (face.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                            select face.GetIPv4Statistics()).Any(statistics => (statistics.BytesReceived > 0) && (statistics.BytesSent > 0));
                }
            }
            catch (Exception ex)
            {
                OnTryError?.Invoke(this, ex);
            }

            return false;
        }
        #endregion
    }
}

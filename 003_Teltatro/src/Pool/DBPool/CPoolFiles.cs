/*
 * Keeps files and a folder tree in the single table tblFiles. A folder exists only as the
 * '/'-separated Location string of its rows, and an otherwise empty folder is held by a marker row
 * named '-=X=-'. AddedDirectory writes that marker; LocationsCounts and GetItemsWithLocation leave
 * it out, while GetItems returns it like any file. Every method builds a text SqlCommand on the
 * shared Constants.G_DBPool.SQLConnection and runs it at once. On an exception the error goes to
 * RaiseOnTryError, and the method returns false, an empty list or null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Pool.DBPool
{
    public class CPoolFiles : IPoolBaseList
    {
        /// <summary>
        /// The list queries leave out the Data column, so file contents are loaded only by
        /// GetItemById through spGetFileItem.
        /// </summary>
        const string spGetFiles = "SELECT Id, Location, Name, Extension FROM tblFiles";
        /// <summary>
        /// Matches the location exactly, so rows in subfolders are not returned.
        /// </summary>
        const string spGetFilesWithLocation = "SELECT Id, Location, Name, Extension FROM tblFiles WHERE Location = @Location";
        const string spGetFileItem = "SELECT * FROM tblFiles WHERE Id = @ID";
        /// <summary>
        /// Only Name and Location are written; Extension, Data and IsDefault are left to the
        /// table's defaults.
        /// </summary>
        const string spAddNewFile = "INSERT INTO[dbo].[tblFiles] ([Name], [Location])" +
                                    " VALUES (@Name, @Location)";
        const string spDeleteFile = "DELETE FROM [dbo].[tblFiles] WHERE Id = @Id";

        /// <summary>
        /// Overwrites all four columns, and a null property is stored as NULL, Data included.
        /// </summary>
        const string spUpdateFile = "UPDATE [dbo].[tblFiles] " +
                                    " SET [Location] = @Location    " +
                                    " ,[Name] = @Name    " +
                                    " ,[Extension] = @Extension    " +
                                    " ,[Data] = @Data" +
                                    " WHERE Id = @Id";

        const string spCopyFile =   "  INSERT INTO[tblFiles] ([Data],[Location],[Name],[Extension],[IsDefault])" +
                                    "  SELECT[Data],[Location],@Name,[Extension],[IsDefault]" +
                                    "  FROM[tblFiles]" +
                                    "  WHERE Id = @Id";

        /// <summary>
        /// Counts rows per location without marker rows, so a folder holding only its marker has no
        /// entry. Rows with a NULL Name also drop out, because comparing NULL is not true.
        /// </summary>
        const string spLocationsCounts = "SELECT DISTINCT [Location], count(*) AS Count FROM tblFiles WHERE Name <> '-=X=-' GROUP BY [Location]";
        /// <summary>
        /// Matches the folder and every folder below it (@pLocationSub is the location with a
        /// trailing '/'), files and marker rows included; a sibling such as "a/b2" is kept.
        /// </summary>
        const string spDeleteDirectory = "DELETE FROM tblFiles WHERE tblFiles.Location = @pLocation OR SUBSTRING(tblFiles.Location, 1, LEN(@pLocationSub)) = @pLocationSub";
        /// <summary>
        /// Each matching location gets its leading old path replaced by the new one. Example: "a/b"
        /// renamed to "a/c" turns "a/b/x" into "a/c/x".
        /// </summary>
        const string spRenameDirectory = " DECLARE @Location NVARCHAR(200) " +
                                         " DECLARE @LocationNew NVARCHAR(200) " +
                                         " DECLARE location_cursor CURSOR FOR  " +
                                         " SELECT tblFiles.Location FROM tblFiles " +
                                         " WHERE tblFiles.Location = @pLocation OR SUBSTRING ( tblFiles.Location, 1, LEN(@pLocationSub) ) = @pLocationSub " +
                                         " OPEN location_cursor;  " +
                                         " FETCH NEXT FROM location_cursor INTO @Location;  " +
                                         " WHILE @@FETCH_STATUS = 0  " +
                                         " BEGIN     " +
                                         " SET @LocationNew = STUFF(@Location, 1, LEN(@pLocation), @pLocationNew)" +    
                                         "     print @LocationNew " +
                                         " UPDATE [dbo].[tblFiles] SET [Location] = @LocationNew WHERE tblFiles.Location = @Location" +
                                         "     FETCH NEXT FROM location_cursor INTO @Location;  " +
                                         " END  " +
                                         " CLOSE location_cursor;  " +
                                         " DEALLOCATE location_cursor;  ";
        /// <summary>
        /// The marker row that makes a folder exist without files has Name '-=X=-', and every
        /// column except Location is NULL.
        /// </summary>
        const string spAddedDirectory = " INSERT INTO [dbo].[tblFiles] " +
                                        " ([Data], [Location], [Name] ,[Extension], [IsDefault]) " +
                                        " VALUES " +
                                        " (NULL, @pLocationNew, '-=X=-', NULL, NULL)";
        /// <summary>
        /// Works only when item is a CFile; any other T leaves file null, and the resulting
        /// exception ends in the error path with false. The passed object's Name is overwritten
        /// before the insert, so the caller sees the new name, but its Id is not set to the new
        /// row's Id.
        /// </summary>
        public bool AddNewItem<T>(T item)
        {
            try
            {
                var file = item as CFile;
                // Only the millisecond part of the clock (0–999) is used, for example 'New File
                // 345', so two files can get the same name.
                file.Name = $"New File {DateTime.Now.Millisecond}";
                var command = new SqlCommand(spAddNewFile, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = file.Name ?? (object)DBNull.Value;
                command.Parameters.Add("@Location", SqlDbType.NVarChar).Value = file.Location ?? (object)DBNull.Value;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }

        /// <summary>
        /// Returns true even when no row has that Id, because the affected-row count is ignored.
        /// </summary>
        public bool DeleteItem(int itemId)
        {
            try
            {
                var command = new SqlCommand(spDeleteFile, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@Id", SqlDbType.Int).Value = itemId;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }
        /// <summary>
        /// Deletes every row whose Location is the given folder or lies below it.
        /// </summary>
        public bool DeleteDirectory(string location)
        {
            try
            {
                var command = new SqlCommand(spDeleteDirectory, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@pLocation", SqlDbType.NVarChar).Value = location;
                command.Parameters.Add("@pLocationSub", SqlDbType.NVarChar).Value = location + "/";
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }
        /// <summary>
        /// Creates a child folder by appending newname as one more segment and inserting only its
        /// marker row. Existing rows are not checked, so repeating the call adds a second marker
        /// for the same folder.
        /// </summary>
        public bool AddedDirectory(string location, string newname)
        {
            try
            {
                var command = new SqlCommand(spAddedDirectory, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                // Example: location 'a/b' with newname 'c' gives ['a','b','c'] and then 'a/b/c'.
                // An empty location splits to [''] and yields '/c'; a null location throws, and
                // the method returns false.
                var segments = location.Split('/');
                Array.Resize(ref segments, segments.Length + 1);
                segments[segments.Length - 1] = newname;
                var newlocation = string.Join("/", segments);
                command.Parameters.Add("@pLocationNew", SqlDbType.NVarChar).Value = newlocation;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }
        /// <summary>
        /// Replaces the last segment of location with newname and moves that folder and everything
        /// below it through the cursor in spRenameDirectory.
        /// </summary>
        public bool RenameDirectory(string location, string newname)
        {
            try
            {
                var command = new SqlCommand(spRenameDirectory, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                // Example: 'a/b' with newname 'c' becomes 'a/c', and 'b' without any '/' becomes
                // just 'c'. A trailing slash, as in 'a/b/', splits into ['a','b',''], so the
                // result is 'a/b/c'.
                var segments = location.Split('/');
                segments[segments.Length - 1] = newname;
                var newlocation = string.Join("/", segments);
                command.Parameters.Add("@pLocation", SqlDbType.NVarChar).Value = location;
                command.Parameters.Add("@pLocationSub", SqlDbType.NVarChar).Value = location + "/";
                command.Parameters.Add("@pLocationNew", SqlDbType.NVarChar).Value = newlocation;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }
        /// <summary>
        /// Reads one row with all its columns, Data included, so this is the call that returns file
        /// contents; IsSelected is left null.
        /// </summary>
        public T GetItemById<T>(int id)
        {
            try
            {
                // This object is returned as is when no row matches, so a missing Id gives an
                // empty CFile with Id 0 rather than null.
                var file = new CFile();
                var command = new SqlCommand(spGetFileItem, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@ID", SqlDbType.Int).Value = id;
                using (var reader = command.ExecuteReader())
                {
                    if (reader.HasRows)
                    {
                        reader.Read();
                        file = new CFile
                        {
                            Id = (int)reader["Id"],
                            Location = (string)(reader["Location"] == DBNull.Value ? string.Empty : reader["Location"]),
                            Name = (string)reader["Name"],
                            Extension = (string)(reader["Extension"] == DBNull.Value ? string.Empty : reader["Extension"]),
                            Data = (byte[])(reader["Data"] == DBNull.Value ? null : reader["Data"])
                        };
                    }
                    reader.Close();
                }
                // Convert.ChangeType returns the object unchanged only when T is CFile. CFile is
                // not IConvertible, so any other T throws InvalidCastException, which is caught
                // below.
                return (T)Convert.ChangeType(file, typeof(T));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            // For a reference type T this yields null.
            return (T)Convert.ChangeType(null, typeof(T));
        }
        /// <summary>
        /// Returns every row, marker rows '-=X=-' included, each without Data and with IsSelected
        /// set to false. NULL Location and Extension become empty strings.
        /// </summary>
        public List<T> GetItems<T>()
        {
            try
            {
                var list = new List<CFile>();
                var command = new SqlCommand(spGetFiles, Constants.G_DBPool.SQLConnection);
                command.CommandType = CommandType.Text;
                using (var reader = command.ExecuteReader())
                {
                    if (reader.HasRows)
                        while (reader.Read())
                        {
                            var file = new CFile
                            {
                                Id = (int)reader["Id"],
                                Location = (string)(reader["Location"] == DBNull.Value ? string.Empty : reader["Location"]),
                                Name = (string)reader["Name"],
                                Extension = (string)(reader["Extension"] == DBNull.Value ? string.Empty : reader["Extension"]),
                                IsSelected = false
                            };
                            list.Add(file);
                        }
                    reader.Close();
                }
                // The same ChangeType rule applies: only T equal to CFile gets the list back.
                return (List<T>)Convert.ChangeType(list, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return new List<T>();
        }
        /// <summary>
        /// Maps each Location to its number of non-marker rows and returns null on failure.
        /// </summary>
        public Dictionary<string, int> LocationsCounts()
        {
            try
            {
                var list = new Dictionary<string, int>();
                var command = new SqlCommand(spLocationsCounts, Constants.G_DBPool.SQLConnection);
                command.CommandType = CommandType.Text;
                using (var reader = command.ExecuteReader())
                {
                    if (reader.HasRows)
                        while (reader.Read())
                        {
                            var cnt = (int)reader["Count"];
                            // A NULL Location and an empty one come back as two groups but map to
                            // the same key ''. The second Add then throws, and the whole call
                            // returns null.
                            var location = (string)(reader["Location"] == DBNull.Value ? string.Empty : reader["Location"]);
                            list.Add(location, cnt);
                        }
                    reader.Close();
                }
                return list;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return default;
        }
        /// <summary>
        /// Lists the files directly inside one folder and skips its marker row, so an empty folder
        /// gives an empty list.
        /// </summary>
        public List<T> GetItemsWithLocation<T>(string location)
        {
            try
            {
                var list = new List<CFile>();
                var command = new SqlCommand(spGetFilesWithLocation, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@Location", SqlDbType.NVarChar).Value = location;
                using (var reader = command.ExecuteReader())
                {
                    if (reader.HasRows)
                        while (reader.Read())
                        {
                            var fname = (string)reader["Name"];
                            if (fname != "-=X=-")
                            {
                                var file = new CFile
                                {
                                    Id = (int)reader["Id"],
                                    Location = (string)(reader["Location"] == DBNull.Value ? string.Empty : reader["Location"]),
                                    Name = fname,
                                    Extension = (string)(reader["Extension"] == DBNull.Value ? string.Empty : reader["Extension"]),
                                    IsSelected = false
                                };
                                list.Add(file);
                            }
                        }
                    reader.Close();
                }
                return (List<T>)Convert.ChangeType(list, typeof(List<T>));
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return new List<T>();
        }

        /// <summary>
        /// Every column is written from the object. One loaded by GetItems or GetItemsWithLocation
        /// has Data null, so updating it stores NULL over the file contents; load it with
        /// GetItemById first to keep them. A non-CFile item ends in the error path with false.
        /// </summary>
        public bool UpdateItem<T>(T item)
        {
            try
            {
                var file = item as CFile;
                var command = new SqlCommand(spUpdateFile, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@Id", SqlDbType.NVarChar).Value = file.Id;
                command.Parameters.Add("@Location", SqlDbType.NVarChar).Value = file.Location ?? (object)DBNull.Value;
                command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = file.Name ?? (object)DBNull.Value;
                command.Parameters.Add("@Extension", SqlDbType.NVarChar).Value = file.Extension ?? (object)DBNull.Value;
                command.Parameters.Add("@Data", SqlDbType.VarBinary).Value = file.Data ?? (object)DBNull.Value;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }

        /// <summary>
        /// The new row's Id is not returned, and the passed object's Id still refers to the source
        /// row.
        /// </summary>
        public bool CopyItem<T>(T item)
        {
            try
            {
                var file = item as CFile;
                // The passed object is renamed in place before the copy, so 'report' at
                // millisecond 57 becomes 'report kopie 57'.
                file.Name = $"{file.Name} kopie {DateTime.Now.Millisecond}";
                var command = new SqlCommand(spCopyFile, Constants.G_DBPool.SQLConnection) { CommandType = CommandType.Text };
                command.Parameters.Add("@Name", SqlDbType.NVarChar).Value = file.Name;
                command.Parameters.Add("@Id", SqlDbType.Int).Value = file.Id;
                command.ExecuteNonQuery();
                return true;
            }
            catch (Exception ex)
            {
                Constants.G_DBPool.RaiseOnTryError(ex);
            }
            return false;
        }
    }
}

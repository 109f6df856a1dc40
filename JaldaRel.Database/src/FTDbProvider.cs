/*
 * Keeps a SQLite record of paired stores, the folder pairings and item rows under each pair,
 * per-file passwords and hashes, sync history, schedules and backup reports. InitDB has to run
 * first: it creates the directory, sets the shared connection string and creates or upgrades the
 * schema, and the other database methods all build their connections from that string through
 * GetSqlConnection. Nearly every method opens its own short-lived connection and runs its
 * statements while holding the shared dbLock, so calls from different threads in this process run
 * one after another. Most methods catch exceptions, pass them to FTLog.Error and return a sentinel
 * such as null, -1, an empty string, Guid.Empty or a default DateTime; a few let exceptions reach
 * the caller. Times are written with ToFileTime and read back with FromFileTime.
 */
using System;
using System.IO;
using System.Data;
using System.Data.SQLite;
using System.Collections.Generic;

using JaldaRel.Log;
using SafePSTMonitor.Common.Data;


namespace JaldaRel.Database
{
    /// <summary>
    /// DB 解決
    /// </summary>
    public static class FTDbProvider
    {
 
        /// <summary>
        /// Process-wide lock that every database method takes around its statements. Each call uses
        /// its own connection, so this lock is what keeps two threads in this process from running
        /// statements against the file at the same time. Monitor locks are reentrant, so a method
        /// that already holds it can call another method here without blocking itself;
        /// RemoveStoresMetadata calls GetSyncID this way.
        /// </summary>
        public static readonly object dbLock = new object();
 
        /// <summary>
        /// Set only by InitDB, to "Data Source=" followed by the database path. Until InitDB has
        /// run, or when InitDB returns early for a path with no directory part, it stays null, and
        /// every connection GetSqlConnection builds starts from null.
        /// </summary>
        private static string ConnectionString;

        /// <summary>
        /// Returns a new, unopened connection on each call. The caller opens it and has to dispose
        /// it; the methods here do that with a using block, or in a finally block in
        /// UpdateFolderHash. This class keeps no connection between calls.
        /// </summary>
        public static SQLiteConnection GetSqlConnection()
        {
            return new SQLiteConnection(ConnectionString);  // 接続用のインスタンスを生成する
        }

        /// <summary>
        /// Maps a folder entry ID on the left store to its partner on the right store for one store
        /// pair. The join ties each tblFolders row to its tblSync row through SyncID, so only
        /// folders registered under the sync row whose Guid1 and Guid2 equal the two GUIDs are
        /// searched. Example: a tblSync row with ID 7 for (A, B) and a folder row with EntryID1
        /// "X", EntryID2 "Y" and SyncID 7 make GetRightFolderEntryID("X", A, B) return "Y".
        /// </summary>
        public static string GetRightFolderEntryID(string leftFolderEntryID, Guid leftStoreGuid, Guid rightStoreGuid)
        {
            string rightFolderEntryID = null;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            // The GUIDs are embedded in their Guid.ToString() text form, the same
                            // form AddFoldersMetadata writes into tblSync. Guid1 must equal the
                            // left GUID and Guid2 the right one, so (A, B) and (B, A) are
                            // different pairs.
                            sqliteCommand.CommandText = $"SELECT EntryID2 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND Guid1 = '{leftStoreGuid}' AND Guid2 = '{rightStoreGuid}' AND EntryID1 = @entryID";
                            // A null entry ID is bound as the empty string, which is also the
                            // column default, so it matches folder rows stored without an ID
                            // rather than matching nothing.
                            sqliteCommand.Parameters.AddWithValue("@entryID", leftFolderEntryID ?? string.Empty);
                            // The connection is opened only after dbLock is held, so the file
                            // isn't touched until this thread owns the lock.
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                // Only the first row is read. The query has no ORDER BY, so if
                                // several folder rows match, SQLite's row order decides which
                                // partner comes back.
                                if (sqliteDataReader.Read())
                                {
                                    rightFolderEntryID = sqliteDataReader.GetString(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // The exception goes to FTLog.Error and the method falls through to return null,
                // so a caller gets the same answer for an error as for a folder that has no
                // pairing.
                FTLog.Error(e);
            }

            return rightFolderEntryID;
        }

        /// <summary>
        /// Same join and store-pair filter as GetRightFolderEntryID, run the other way: the given
        /// ID is matched against EntryID2 and EntryID1 is returned. With the rows from that
        /// example, GetLeftFolderEntryID("Y", A, B) returns "X". No match or an exception gives
        /// null.
        /// </summary>
        public static string GetLeftFolderEntryID(string rightFolderEntryID, Guid leftStoreGUID, Guid rightStoreGUID)
        {
            string leftFolderEntryID = null;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = $"SELECT EntryID1 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}' AND EntryID2 = @entryID";
                            sqliteCommand.Parameters.AddWithValue("@entryID", rightFolderEntryID ?? string.Empty);
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    leftFolderEntryID = sqliteDataReader.GetString(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return leftFolderEntryID;
        }

        /// <summary>
        /// Registers a pairing of two folder entry IDs under a store pair, creating the pair's
        /// tblSync row first when needed. A non-negative syncID is used as given and skips every
        /// tblSync lookup; a negative one makes the method find the row by Guid1/Guid2 and insert
        /// one if it is absent. If a folder row with this SyncID, EntryID1 and EntryID2 already
        /// exists, the method returns without writing. All statements run on one connection under
        /// dbLock, and exceptions go to FTLog.Error.
        /// </summary>
        public static void AddFoldersMetadata(string entryID1, string entryID2, Guid leftStoreGUID, Guid rightStoreGUID, long syncID, bool swap)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        // Here the connection is opened before the command is created, because the
                        // same command then runs a series of statements, each one after changing
                        // CommandText.
                        sqliteConnection.Open();
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            // -1 stands for "no existing folder row". IDs assigned through
                            // AUTOINCREMENT are positive, so any row found by the check below
                            // turns it non-negative.
                            long ID = -1;
                            //Get SyncID if not passed
                            if (syncID < 0)
                            {
                                // First lookup of the pair's tblSync row, with the GUIDs embedded
                                // in the same text form that the REPLACE below writes.
                                sqliteCommand.CommandText = $"SELECT tblSync.ID FROM tblSync WHERE Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}'";
                                using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                {
                                    if (sqliteDataReader.Read())
                                    {
                                        syncID = sqliteDataReader.GetInt64(0);
                                    }
                                    else
                                    {
                                        // The reader is closed before the command runs another
                                        // statement, so the command is free for the REPLACE that
                                        // follows.
                                        sqliteDataReader.Close();
                                        // NULL for the AUTOINCREMENT ID makes SQLite assign a
                                        // fresh one, so this REPLACE works as a plain insert.
                                        // PstID1 and PstID2 take their schema default of an empty
                                        // string, SyncType is 0, and LastSyncTime and ErrorCount
                                        // stay NULL. The new ID isn't read here; syncID is still
                                        // negative, so the second lookup below fetches it.
                                        sqliteCommand.CommandText = $"REPLACE INTO tblSync (ID, Guid1, Guid2, SyncType, LastSyncTime) VALUES (NULL, '{leftStoreGUID}', '{rightStoreGUID}', 0, NULL)";
                                        sqliteCommand.ExecuteNonQuery();
                                    }
                                }
                                //cannot add tblSync;
                                if (syncID < 0)
                                {
                                    // Runs only while syncID is still negative, which after a
                                    // successful first lookup it no longer is. After the insert
                                    // above, this reads the new row's ID.
                                    sqliteCommand.CommandText = $"SELECT tblSync.ID FROM tblSync WHERE Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}'";
                                    using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                    {
                                        if (sqliteDataReader.Read())
                                        {
                                            syncID = sqliteDataReader.GetInt64(0);
                                        }
                                    }
                                }
                            }

                            //check for fodler exist
                            sqliteCommand.CommandText = $"SELECT tblFolders.ID FROM tblSync, tblFolders WHERE tblSync.ID = SyncID AND SyncID = {syncID} AND EntryID1 = @entryID1 AND EntryID2 = @entryID2";
                            // Parameters stay on the command when CommandText changes, so the
                            // REPLACE statements below reuse @entryID1 and @entryID2 without
                            // binding them again. Null IDs are bound as empty strings.
                            sqliteCommand.Parameters.AddWithValue("@entryID1", entryID1 ?? string.Empty);
                            sqliteCommand.Parameters.AddWithValue("@entryID2", entryID2 ?? string.Empty);
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    ID = sqliteDataReader.GetInt64(0);
                                }
                            }
                            // A row with this exact pair already exists under the sync ID, so
                            // nothing is written. Returning here still disposes the reader,
                            // command and connection and releases dbLock through the enclosing
                            // blocks.
                            if (ID >= 0)
                            {
                                return;
                            }

                            // swap decides which column each argument lands in. Example: entryID1
                            // "L" and entryID2 "R" with swap true store EntryID1 "R" and EntryID2
                            // "L"; with swap false the order is kept. New rows always get Active =
                            // 1 and a fresh ID from the NULL value.
                            if (!swap)
                            {
                                sqliteCommand.CommandText = $"REPLACE INTO tblFolders (ID, EntryID1, EntryID2, SyncID, Active) VALUES (NULL, @entryID1, @entryID2, {syncID}, 1)";                                
                            }
                            else
                            {
                                sqliteCommand.CommandText = $"REPLACE INTO tblFolders (ID, EntryID1, EntryID2, SyncID, Active) VALUES (NULL, @entryID2, @entryID1, {syncID}, 1)";
                            }
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Deletes one folder pairing and its items. The given entry ID is matched in EntryID2 when
        /// swapped is true and in EntryID1 otherwise. A negative syncID selects the pair through
        /// tblSync's Guid1/Guid2; a non-negative one filters on SyncID and ignores the GUIDs,
        /// though the join still requires the tblSync row to exist. Only the first matching folder
        /// row is removed. With no match nothing is deleted, and exceptions go to FTLog.Error.
        /// </summary>
        public static void RemoveFolderMetadata(string entryID, Guid leftStoreGUID, Guid rightStoreGUID, long syncID, bool swapped)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        // Assigned only by the read below. The else branch returns, so ID always
                        // holds a value by the time the delete statements use it.
                        long ID;
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            if (swapped)
                            {
                                if (syncID < 0)
                                {
                                    sqliteCommand.CommandText = $"SELECT tblFolders.ID, EntryID1 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}' AND EntryID2 = @entryID";
                                }
                                else
                                {
                                    sqliteCommand.CommandText = $"SELECT tblFolders.ID, EntryID1 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND SyncID = {syncID} AND EntryID2 = @entryID";
                                }
                            }
                            else
                            {
                                if (syncID < 0)
                                {
                                    sqliteCommand.CommandText = $"SELECT tblFolders.ID, EntryID2 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}' AND EntryID1 = @entryID";
                                }
                                else
                                {
                                    sqliteCommand.CommandText = $"SELECT tblFolders.ID, EntryID2 FROM tblFolders, tblSync WHERE tblSync.ID = SyncID AND SyncID = {syncID} AND EntryID1 = @entryID";
                                }
                            }
                            // Null becomes the empty string, so it matches folder rows whose entry
                            // ID column still holds the empty default.
                            sqliteCommand.Parameters.AddWithValue("@entryID", entryID ?? string.Empty);
                            
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    ID = sqliteDataReader.GetInt64(0);
							    }
							    else
							    {
								    // No folder row matched, so there is nothing to delete.
								    // Returning here still releases dbLock and disposes the
								    // reader, command and connection.
								    return;          
							    }
                            }
                        }

                        // The deletes use a fresh command after the first command and its reader
                        // have been disposed. The folder row goes first, then every tblItems row
                        // whose FolderID is the same ID, so no items are left pointing at the
                        // removed folder.
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = $"DELETE FROM tblFolders WHERE ID = {ID}";
                            sqliteCommand.ExecuteNonQuery();

                            sqliteCommand.CommandText = $"DELETE FROM tblItems WHERE FolderID = {ID}";
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

        }

        /// <summary>
        /// Finds the tblSync row for a pair of string store IDs in PstID1 and PstID2 and returns
        /// its ID, or -1 when no row matches or an error occurs. Nulls are bound as empty strings,
        /// the schema default for these columns, so a call with two nulls matches rows that
        /// AddFoldersMetadata created, since it never sets PstID values. The ID is read with
        /// GetInt32.
        /// </summary>
        public static int GetSyncID(string storeID1, string storeID2)
        {
            int syncID = -1;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = "SELECT ID FROM tblSync WHERE PstID1 = @storeID1 AND PstID2 = @storeID2";
                            sqliteCommand.Parameters.AddWithValue("@storeID1", storeID1 ?? string.Empty);
                            sqliteCommand.Parameters.AddWithValue("@storeID2", storeID2 ?? string.Empty);
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    syncID = sqliteDataReader.GetInt32(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return syncID;
        }

        /// <summary>
        /// Finds a tblSync row by one GUID: Guid1 when leftGuid is true (the default), Guid2
        /// otherwise. If several pairs share that GUID, the first row the reader returns is used
        /// and the others aren't reported. -1 means no row or an error.
        /// </summary>
        public static int GetSyncID(Guid guid, bool leftGuid = true)
        {
            int syncID = -1;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            if (leftGuid)
                            {
                                sqliteCommand.CommandText = $"SELECT ID FROM tblSync WHERE Guid1 = '{guid}'";
                            }
                            else
                            {
                                sqliteCommand.CommandText = $"SELECT ID FROM tblSync WHERE Guid2 = '{guid}'";
                            }
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    syncID = sqliteDataReader.GetInt32(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return syncID;
        }

        /// <summary>
        /// Exact-pair lookup: Guid1 must equal the left GUID and Guid2 the right one, so (A, B) and
        /// (B, A) find different rows. RemoveStoresMetadata(Guid, Guid) uses it to find the row to
        /// delete. Returns -1 for no row or an error.
        /// </summary>
        public static int GetSyncID(Guid leftStoreGUID, Guid rightStoreGUID)
        {
            int syncID = -1;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = $"SELECT ID FROM tblSync WHERE Guid1 = '{leftStoreGUID}' AND Guid2 = '{rightStoreGUID}'";
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    syncID = sqliteDataReader.GetInt32(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return syncID;
        }

        /// <summary>
        /// Get Paired Store ID
        /// </summary>
        /// <param name="StoreID"></param>
        /// <returns></returns>
        public static string GetStorePairID(string StoreID, bool getRightID = true)
        {
            // The empty string is the not-found result, and it is also returned at once for a null
            // or empty StoreID, without opening a connection.
            string WantedStoreID = string.Empty;

            if (string.IsNullOrEmpty(StoreID)) return WantedStoreID;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        // The read runs inside a transaction. An exception inside it is rolled
                        // back by the inner catch and isn't passed to FTLog.Error, so the caller
                        // gets whatever WantedStoreID held, usually the empty string.
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;

                                    // getRightID picks the direction: true treats StoreID as
                                    // PstID1 and returns the paired PstID2, false does the
                                    // reverse. Example: a row with PstID1 "P" and PstID2 "Q" gives
                                    // "Q" for ("P", true) and "P" for ("Q", false).
                                    if (getRightID)
                                    {
                                        sqliteCommand.CommandText = @"SELECT PstID2 FROM tblSync WHERE PstID1 = @id1";
                                        sqliteCommand.Parameters.AddWithValue("@id1", StoreID);
                                    }
                                    else
                                    {
                                        sqliteCommand.CommandText = @"SELECT PstID1 FROM tblSync WHERE PstID2 = @id2";
                                        sqliteCommand.Parameters.AddWithValue("@id2", StoreID);
                                    }
                                    
                                    using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                    {
                                        if (sqliteDataReader.Read())
                                        {
                                            WantedStoreID = sqliteDataReader.GetString(0);
                                        }
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return WantedStoreID;
        }

        /// <summary>
        /// Get Paired Store GUID
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public static Guid GetStorePairGUID(Guid guid, bool getRightID = true)
        {
            // Guid.Empty is both the immediate answer for an empty input and the not-found result.
            // As in GetStorePairID, an error inside the transaction is rolled back by the inner
            // catch without reaching FTLog.Error.
            Guid WantedStoreGUID = Guid.Empty;

            if (Guid.Empty == guid) return Guid.Empty;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;

                                    // With getRightID true, the GUID is taken as the left store
                                    // and the right store's GUID is returned; false treats it as
                                    // the right store and returns the left one.
                                    if (getRightID)
                                    {
                                        sqliteCommand.CommandText = @"SELECT Guid2 FROM tblSync WHERE Guid1 = @id1";
                                        // The Guid is bound in the string form that the TEXT column holds.
                                        sqliteCommand.Parameters.AddWithValue("@id1", guid.ToString());
                                    }
                                    else
                                    {
                                        sqliteCommand.CommandText = @"SELECT Guid1 FROM tblSync WHERE Guid2 = @id2";
                                        sqliteCommand.Parameters.AddWithValue("@id2", guid.ToString());
                                    }
                                    using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                    {
                                        if (sqliteDataReader.Read())
                                        {
                                            // If several rows share this GUID, only the first one
                                            // read is returned.
                                            WantedStoreGUID = sqliteDataReader.GetGuid(0);
                                        }
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return WantedStoreGUID;
        }

        /// <summary>
        /// Deletes everything recorded for one exact store pair: the tblSync row, every tblFolders
        /// row under it and every tblItems row under those folders. All of it runs in one
        /// transaction on one connection, so an exception rolls back every delete made so far; that
        /// inner exception isn't passed to FTLog.Error. If the pair has no tblSync row, nothing is
        /// deleted and an empty transaction is committed.
        /// </summary>
        public static void RemoveStoresMetadata(Guid leftStoreGUID, Guid rightStoreGUID)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;

                                    // GetSyncID opens a second connection and takes dbLock again.
                                    // This thread already holds the lock and Monitor locks are
                                    // reentrant, so the call goes ahead instead of blocking. Its
                                    // read runs outside this method's transaction, which hasn't
                                    // written anything yet.
                                    int syncID = FTDbProvider.GetSyncID(leftStoreGUID, rightStoreGUID);
                                    if (syncID >= 0)
                                    {
                                        // The tblSync row can be deleted first because the folder
                                        // query below filters tblFolders on SyncID alone and
                                        // doesn't join tblSync.
                                        sqliteCommand.CommandText = $"DELETE FROM tblSync WHERE ID = {syncID}";
                                        sqliteCommand.ExecuteNonQuery();

                                        // Folder IDs are collected into a list first, so the
                                        // reader is closed before the same command runs the item
                                        // deletes. Example: folders 3 and 5 under sync ID 7 lead
                                        // to deletes of tblItems rows with FolderID 3, then
                                        // FolderID 5, and finally of both folder rows.
                                        List<int> folderIDList = new List<int>();
                                        sqliteCommand.CommandText = $"SELECT ID FROM tblFolders WHERE SyncID = {syncID}";
                                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                        {
                                            while (sqliteDataReader.Read())
                                            {
                                                folderIDList.Add(sqliteDataReader.GetInt32(0));
                                            }
                                        }

                                        foreach (int folderID in folderIDList)
                                        {
                                            sqliteCommand.CommandText = $"DELETE FROM tblItems WHERE FolderID = {folderID}";
                                            sqliteCommand.ExecuteNonQuery();
                                        }

                                        sqliteCommand.CommandText = $"DELETE FROM tblFolders WHERE SyncID = {syncID}";
                                        sqliteCommand.ExecuteNonQuery();
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Same cascade as the two-GUID overload, but the pair is found by its left GUID alone
        /// through GetSyncID(Guid), with leftGuid left at true. Only the one sync row that lookup
        /// returns is removed; other pairs that share the same Guid1 keep their rows. An exception
        /// rolls back the whole transaction without reaching FTLog.Error.
        /// </summary>
        public static void RemoveStoresMetadata(Guid leftStoreGuid)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;

                                    // Reentrant call, as in the two-GUID overload: this thread
                                    // already holds dbLock, so the lock inside GetSyncID doesn't
                                    // block.
                                    int syncID = FTDbProvider.GetSyncID(leftStoreGuid);
                                    if (syncID >= 0)
                                    {
                                        sqliteCommand.CommandText = $"DELETE FROM tblSync WHERE ID = {syncID}";
                                        sqliteCommand.ExecuteNonQuery();

                                        List<int> folderIDList = new List<int>();
                                        sqliteCommand.CommandText = $"SELECT ID FROM tblFolders WHERE SyncID = {syncID}";
                                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                        {
                                            while (sqliteDataReader.Read())
                                            {
                                                folderIDList.Add(sqliteDataReader.GetInt32(0));
                                            }
                                        }

                                        foreach (int folderID in folderIDList)
                                        {
                                            sqliteCommand.CommandText = $"DELETE FROM tblItems WHERE FolderID = {folderID}";
                                            sqliteCommand.ExecuteNonQuery();
                                        }

                                        sqliteCommand.CommandText = $"DELETE FROM tblFolders WHERE SyncID = {syncID}";
                                        sqliteCommand.ExecuteNonQuery();
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Reads the two stored hashes of one folder row. Both out values are assigned after the
        /// try/catch, so they are always set, to the row's Hash1 and Hash2 when it exists and
        /// otherwise to empty strings. Errors go to FTLog.Error.
        /// </summary>
        public static void GetFoldersHash(int folderID, out string hashLeft, out string hashRight)
        {
            string hash1String = "";
            string hash2String = "";

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            // The ID is written in quotes, as text. The ID column has INTEGER
                            // affinity, which SQLite applies to the text operand in the
                            // comparison, so '5' still matches the row whose ID is 5.
                            sqliteCommand.CommandText = $"SELECT Hash1, Hash2 FROM tblFolders WHERE ID = '{folderID}'";
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    hash1String = sqliteDataReader.GetString(0);
                                    hash2String = sqliteDataReader.GetString(1);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            hashLeft = hash1String;
            hashRight = hash2String;
        }

        /// <summary>
        /// If a caller passes a connection, this method opens it when needed and leaves it open;
        /// the caller keeps ownership. Without one, a new connection is created here and closed at
        /// the end. Null hashes are stored as empty strings.
        /// </summary>
        public static void UpdateFolderHash(int folderID, string hashLeft, string hashRight, SQLiteConnection sqliteConnection = null)
        {
            // Set only when this method creates the connection itself, so the finally block
            // disposes that connection and never one the caller passed in.
            SQLiteConnection ownConnection = null;
            try
            {
                if (sqliteConnection == null)
                {
                    sqliteConnection = ownConnection = GetSqlConnection();
                }
                // A passed-in connection may already be open, so Open is called only when it
                // isn't. Unlike most methods here, the connection is opened before dbLock is
                // taken.
                if (sqliteConnection.State != ConnectionState.Open)
                {
                    sqliteConnection.Open();
                }
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        // folderID is an int, so the interpolated text is only digits and a sign.
                        // An ID that matches no row updates nothing and raises no error.
                        sqliteCommand.CommandText = $"UPDATE tblFolders SET Hash1 = @hash1, Hash2 = @hash2 WHERE ID = {folderID}";
                        sqliteCommand.Parameters.AddWithValue("@hash1", hashLeft ?? string.Empty);
                        sqliteCommand.Parameters.AddWithValue("@hash2", hashRight ?? string.Empty);
                        sqliteCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
            finally
            {
                ownConnection?.Dispose();
            }
        }


        /// <summary>
        /// Stamps the tblSync row for a PstID1/PstID2 pair with a sync time and stores
        /// syncDirection in SyncType. ToFileTime converts the time to UTC, treating a Local or
        /// Unspecified value as local time, and counts in 100-nanosecond ticks, so a time one
        /// second later is stored as a number 10,000,000 higher. Null IDs are bound as empty
        /// strings, and if no row matches nothing changes.
        /// </summary>
        public static void UpdateLastSyncTime(int syncDirection, string storeID1, string storeID2, DateTime time)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();
                            sqliteCommand.CommandText = $"UPDATE tblSync SET LastSyncTime = {time.ToFileTime()}, SyncType = {syncDirection} WHERE PstID1 = @storeID1 AND PstID2 = @storeID2";
                            sqliteCommand.Parameters.AddWithValue("@storeID1", storeID1 ?? string.Empty);
                            sqliteCommand.Parameters.AddWithValue("@storeID2", storeID2 ?? string.Empty);
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Sets ErrorCount on every tblSync row whose PstID1 equals storeID, with a null ID matched
        /// as the empty string. There is no try/catch here, so a failure to open the connection or
        /// run the statement reaches the caller instead of FTLog.Error.
        /// </summary>
        public static void UpdatePstErrorCount(string storeID, int errorCount)
        {
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        sqliteConnection.Open();
                        sqliteCommand.CommandText = $"UPDATE tblSync SET ErrorCount = {errorCount} WHERE PstID1 = @storeID";
                        sqliteCommand.Parameters.AddWithValue("@storeID", storeID ?? string.Empty);
                        sqliteCommand.ExecuteNonQuery();
                    }
                }
            }
        }
        
        /// <summary>
        /// GUID overload: every row whose Guid1 matches gets the new count, whichever right store
        /// it is paired with. Exceptions also reach the caller.
        /// </summary>
        public static void UpdatePstErrorCount(Guid storeGUID, int errorCount)
        {
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        sqliteConnection.Open();
                        sqliteCommand.CommandText = $"UPDATE tblSync SET ErrorCount = {errorCount} WHERE Guid1 = '{storeGUID}'";
                        sqliteCommand.ExecuteNonQuery();
                    }
                }
            }
        }

        /// <summary>
        /// Returns the ErrorCount of the first tblSync row whose Guid1 matches, or -1 when there is
        /// no such row or its ErrorCount is NULL. The column has no default, so rows inserted
        /// without a count, such as those AddFoldersMetadata creates, read as -1. Exceptions reach
        /// the caller.
        /// </summary>
        public static int GetPstErrorCount(Guid storeGUID)
        {
            int count = -1;
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        sqliteCommand.CommandText = $"SELECT ErrorCount FROM tblSync WHERE Guid1 = '{storeGUID}'";
                        sqliteConnection.Open();
                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                        {
                            if (sqliteDataReader.Read())
                            {
                                if (!sqliteDataReader.IsDBNull(0))
                                {
                                    count = sqliteDataReader.GetInt32(0);
                                }
                            }
                        }
                    }
                }
            }
            return count;
        }

        /// <summary>
        /// Convert Object to string, return empty string if null
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string GetString(object value)
        {
            // DBNull becomes the empty string and any other value goes through ToString. A plain
            // null isn't DBNull.Value, so value.ToString() throws a NullReferenceException, which
            // the catch also turns into the empty string. Example: DBNull.Value gives "", 42 gives
            // "42", and null gives "".
            try
            {
                return value != DBNull.Value ? value.ToString() : string.Empty;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Looks up the Password column of the first tblStores row with this FilePath. The result
        /// is the empty string when no row matches, when the column is NULL (through GetString), or
        /// when an exception is handed to FTLog.Error.
        /// </summary>
        public static string GetPassword(string filePath)
        {
            string password = "";

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = "SELECT Password from tblStores WHERE FilePath = @FilePath";

                            SQLiteParameter filepathParameter = new SQLiteParameter("@FilePath", filePath);
                            sqliteCommand.Parameters.Add(filepathParameter);

                            sqliteConnection.Open();
                            
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    password = GetString(sqliteDataReader.GetValue(0));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return password;
        }

        /// <summary>
        /// Writes a file's password only when it changes. The current value is read first: an
        /// existing row with a different value is updated, a row with the same value is left alone,
        /// and a missing row leads to an insert. The comparison goes through GetString, so a stored
        /// NULL compares as the empty string. Example: stored "a" and new "b" give an UPDATE;
        /// stored "b" and new "b" write nothing.
        /// </summary>
        public static void SetPassword(string filePath, string password)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = "SELECT Password from tblStores WHERE FilePath = @FilePath";

                            SQLiteParameter filepathParameter = new SQLiteParameter("@FilePath", filePath);
                            sqliteCommand.Parameters.Add(filepathParameter);
                            // Both parameters are bound before the SELECT, so the UPDATE or INSERT
                            // chosen afterwards runs on the same command without binding again;
                            // changing CommandText leaves the parameter collection in place.
                            SQLiteParameter passwordParameter = new SQLiteParameter("@Password", password);
                            sqliteCommand.Parameters.Add(passwordParameter);

                            // Stays empty when no write is needed, which the check after the
                            // reader uses to skip ExecuteNonQuery.
                            string commandText = string.Empty;

                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    if (GetString(sqliteDataReader.GetValue(0)) != password)
                                    {
                                        commandText = "UPDATE tblStores SET Password = @Password WHERE FilePath = @FilePath";
                                    }
                                }
                                else
                                {
                                    commandText = "INSERT INTO tblStores (FilePath, Password) VALUES(@FilePath, @Password)";
                                }
                            }

                            // The reader is disposed before the write runs on the same command and
                            // connection, still inside dbLock, so no other thread in this process
                            // going through this class can change the row between the read and the
                            // write.
                            if (!string.IsNullOrEmpty(commandText))
                            {
                                sqliteCommand.CommandText = commandText;
                                sqliteCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }



        #region DB Creating
        /// <summary>
        /// Has to run before any other database method: it takes the directory from DbPath, creates
        /// it if missing, sets the shared connection string and creates or upgrades the schema. For
        /// a path with no directory part, such as a bare file name, Path.GetDirectoryName gives an
        /// empty string, so the method returns early and leaves ConnectionString as it was. Schema
        /// errors are handled inside CreateDB, so this method doesn't throw for them.
        /// </summary>
        public static void InitDB(string DbPath)
        {
            string fullPath = Path.GetDirectoryName(DbPath);
            if (string.IsNullOrEmpty(fullPath))
            {
                return;
            }
            var dir = new DirectoryInfo(fullPath);
            if (!dir.Exists)
            {
                // DirectoryInfo.Create builds every missing folder along the path, so a nested
                // path is created in one call.
                dir.Create();
            }

            // DbPath is used exactly as given; every later GetSqlConnection call builds its
            // connection from this string.
            ConnectionString = "Data Source=" + DbPath + ";";
            CreateDB();
        }

        /// <summary>
        /// Creates every table and index that is absent and adds the later columns, all in one
        /// transaction, so one run applies either the whole schema step or none of it. CREATE ...
        /// IF NOT EXISTS and the column checks mean that running it on an existing file only fills
        /// in what is missing. An exception rolls back and is rethrown to the outer catch, which
        /// hands it to FTLog.Error, so InitDB's caller never sees it.
        /// </summary>
        private static void CreateDB()
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                SQLiteCommand cmd;
                                using (cmd = sqliteConnection.CreateCommand())
                                {
                                    // Every table uses INTEGER PRIMARY KEY AUTOINCREMENT, so
                                    // inserting NULL into ID, as the REPLACE and INSERT statements
                                    // in this class do, yields a new ID that SQLite never reuses,
                                    // even after rows are deleted.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblSyncInfo (ID INTEGER PRIMARY KEY AUTOINCREMENT, SyncStartTime INTEGER, SyncFinishTime INTEGER, ScheduledSync TINYINT);");
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblSyncSchedule (ID INTEGER PRIMARY KEY AUTOINCREMENT, NextSyncTime INTEGER, ProfileName TEXT DEFAULT NULL, HistorySync INTEGER DEFAULT 0);");

                                    // tblSync starts with PstID1 and PstID2 only. Guid1 and Guid2
                                    // are appended below when missing, so on new and old files
                                    // alike they end up as the last two columns.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblSync (ID INTEGER PRIMARY KEY AUTOINCREMENT, PstID1 TEXT DEFAULT \"\", PstID2 TEXT DEFAULT \"\", SyncType INTEGER, LastSyncTime INTEGER, ErrorCount INTEGER);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblSync_PstID1_index on tblSync (PstID1);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblSync_PstID2_index on tblSync (PstID2);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS tblSync_ID_index on tblSync (ID ASC);");

                                    // The Guid column is appended later, which gives the column
                                    // order ID, PstID, PstPath, Guid that the positional REPLACE
                                    // in SetStorePath(Guid) relies on.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblStoreIDToPath (ID INTEGER PRIMARY KEY AUTOINCREMENT, PstID TEXT, PstPath TEXT);");

                                    // SyncID is declared with an empty-string default, but the one
                                    // insert into tblFolders in this class always supplies a
                                    // number for it.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblFolders (ID INTEGER PRIMARY KEY AUTOINCREMENT, EntryID1 TEXT DEFAULT \"\", EntryID2 TEXT DEFAULT \"\", SyncID INTEGER DEFAULT \"\", Hash1 TEXT DEFAULT \"\", Hash2 TEXT DEFAULT \"\", Active INTEGER);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblFolders_PstID1_index on tblFolders (EntryID1);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblFolders_PstID2_index on tblFolders (EntryID2);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS tblFolders_ID_index on tblFolders (ID ASC);");

                                    // This class never inserts into tblItems. It creates the table
                                    // and deletes rows from it by FolderID in RemoveFolderMetadata
                                    // and RemoveStoresMetadata.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblItems (ID INTEGER PRIMARY KEY AUTOINCREMENT, EntryID1 TEXT DEFAULT \"\", Subject1 TEXT DEFAULT \"\", CompanyName1 TEXT DEFAULT \"\", LastModificationTime1 INTEGER, Read2 INTEGER, EntryID2 TEXT DEFAULT \"\", Subject2 TEXT DEFAULT \"\", CompanyName2 TEXT DEFAULT \"\", LastModificationTime2 INTEGER, Read1 INTEGER DEFAULT 0, FolderID INTEGER, UnRead INTEGER DEFAULT -1);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS tblItems_ID_index on tblItems (ID ASC);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblItems_EntryID1_index on tblItems (EntryID1);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblItems_EntryID2_index on tblItems (EntryID2);");

                                    // Holds the per-file Password that GetPassword and SetPassword
                                    // read and write, looked up by FilePath; FilePath has no
                                    // unique constraint or index.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblStores (ID INTEGER PRIMARY KEY AUTOINCREMENT, FilePath TEXT, Password TEXT);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS tblStores_ID_index on tblStores (ID ASC);");

                                    // Columns ID, StorePath and Hash, with ProfileName appended
                                    // below; the positional insert in SetStoreHash depends on that
                                    // order.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblStoreHashes (ID INTEGER PRIMARY KEY AUTOINCREMENT, StorePath TEXT, Hash TEXT);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS tblStoreHashes_ID_index on tblStoreHashes (ID ASC);");
                                    ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblStoreHashes_StorePath_index on tblStoreHashes (StorePath);");

                                    //Add new columns
                                    if (!TableContainsColumn(ref cmd, "tblSync", "GUID1"))
                                    {
                                        // The column check ignores case, so "GUID1" finds an
                                        // existing Guid1 column and the ALTER runs only on files
                                        // that lack it. The index is created in the same step as
                                        // the column.
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblSync ADD COLUMN Guid1 TEXT DEFAULT NULL;");
                                        ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblSync_Guid1_index on tblSync (Guid1);");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblSync", "GUID2"))
                                    {
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblSync ADD COLUMN Guid2 TEXT DEFAULT NULL;");
                                        ExecuteNonQuery(ref cmd, "CREATE INDEX IF NOT EXISTS tblSync_Guid2_index on tblSync (Guid2);");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblStoreIDToPath", "GUID"))
                                    {
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblStoreIDToPath ADD COLUMN Guid TEXT DEFAULT NULL;");
                                    }

                                    // tblReports is created with ten columns and gets ProfileName
                                    // as the eleventh below; SetReport inserts eleven positional
                                    // values in exactly this order.
                                    ExecuteNonQuery(ref cmd, "CREATE TABLE IF NOT EXISTS tblReports (ID INTEGER PRIMARY KEY AUTOINCREMENT, reportTime bigint, backupStatus INTEGER, backupSize bigint, filesTotal INTEGER, newItems INTEGER, modifiedItems INTEGER, deletedItems INTEGER, duration bigint, reported INTEGER DEFAULT 0);");
                                    ExecuteNonQuery(ref cmd, "CREATE UNIQUE INDEX IF NOT EXISTS reports_ID_index on tblReports (ID ASC);");

                                    if (!TableContainsColumn(ref cmd, "tblSyncInfo", "profileName"))
                                    {
                                        // SQLite column names aren't case sensitive, so this
                                        // profileName column is the same one the queries here
                                        // spell ProfileName.
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblSyncInfo ADD COLUMN profileName TEXT DEFAULT NULL;");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblReports", "ProfileName"))
                                    {
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblReports ADD COLUMN ProfileName TEXT DEFAULT NULL;");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblSyncInfo", "HistoryBackup"))
                                    {
                                        // HistoryBackup and SyncStatus default to 0, so rows
                                        // written before these columns existed read as a regular
                                        // backup with status 0.
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblSyncInfo ADD COLUMN HistoryBackup INTEGER DEFAULT 0;");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblSyncInfo", "SyncStatus"))
                                    {
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblSyncInfo ADD COLUMN SyncStatus INTEGER DEFAULT 0;");
                                    }

                                    if (!TableContainsColumn(ref cmd, "tblStoreHashes", "ProfileName"))
                                    {
                                        ExecuteNonQuery(ref cmd, "ALTER TABLE tblStoreHashes ADD COLUMN ProfileName TEXT DEFAULT NULL;");
                                    }
                                }

                                // Commits only after every statement has succeeded. The catch
                                // below rolls back and rethrows, so the error reaches FTLog.Error
                                // in the outer catch.
                                sqliteTransaction.Commit();
                            }
                            catch (Exception)
                            {
                                sqliteTransaction.Rollback();
                                throw;
                            }
                        }

                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Runs one schema statement on the shared command by replacing its text. An exception from
        /// the statement passes straight up to CreateDB's rollback.
        /// </summary>
        private static void ExecuteNonQuery(ref SQLiteCommand cmd, string queryText)
        {
            cmd.CommandText = queryText;
            cmd.ExecuteNonQuery();
        }

        private static bool TableContainsColumn(ref SQLiteCommand cmd, string tableName, string column)
        {
            List<string> columnList = new List<string>();

            // Pass the PRAGMA a table name and you'll get back all a table's column names
            cmd.CommandText = String.Format("PRAGMA table_info('{0}');", tableName);
            using (SQLiteDataReader rdr = cmd.ExecuteReader())
            {
                while (rdr.Read())
                {
                    // Indexes :
                    //      0 = CID - A column number
                    //      1 = NAME - Column name
                    //      2 = TYPE - Data type as specified in the CREATE statement
                    if (rdr.HasRows)
                    {
                        columnList.Add(rdr.GetValue(1).ToString());
                    }
                }
            }

            // Search for our column name
            if (columnList.FindIndex(0, existingColumn => existingColumn.ToLower().Equals(column.ToLower())) >= 0)
            {
                return true;
            }
            return false;
        }
        #endregion


        #region StoreID convert
        /// <summary>
        /// Returns the PstPath stored for a store GUID in tblStoreIDToPath, or the empty string for
        /// Guid.Empty, no row or an error. The GUID is bound as a Guid value, the same way
        /// SetStorePath(Guid) binds it when writing.
        /// </summary>
        public static string GetStorePath(Guid storeGUID)
        {
            string path = string.Empty;
            if (Guid.Empty == storeGUID)
            {
                return string.Empty;
            }

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT PstPath FROM tblStoreIDToPath WHERE Guid=@guid";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@guid", storeGUID));
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    path = sqliteDataReader.GetString(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return path;
        }

        /// <summary>
        /// Records the path for a string store ID: updates the tblStoreIDToPath row that already
        /// holds this PstID or, when none does, inserts a new one. Returns false for a null or
        /// empty argument or when an exception is handed to FTLog.Error, and true otherwise, even
        /// if the statement changed no row.
        /// </summary>
        public static bool SetStorePath(string storeID, string storePath)
        {
            if (string.IsNullOrEmpty(storeID) || string.IsNullOrEmpty(storePath))
            {
                return false;
            }

            try
            {
                int index = -1;
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT ID FROM tblStoreIDToPath WHERE PstID=@id";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@id", storeID));
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    index = sqliteDataReader.GetInt32(0);
                                }
                            }

                            // index stays -1 unless the SELECT found a row. IDs assigned through
                            // AUTOINCREMENT are positive, so any found row takes the update
                            // branch.
                            if (index >= 0)
                            {
                                sqliteCommand.CommandText = @"UPDATE tblStoreIDToPath SET PstID=@storeid, PstPath=@path WHERE ID=@id";
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@storeid", storeID));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@id", index));
                                sqliteCommand.ExecuteNonQuery();
                            }
                            else
                            {
                                // New rows get an automatic ID from the NULL first value.
                                sqliteCommand.CommandText = @"REPLACE INTO tblStoreIDToPath (ID, PstID, PstPath) VALUES(NULL, @storeid, @path)";
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@storeid", storeID));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                                sqliteCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// GUID overload of the same update-or-insert, keyed by the Guid column. Unlike the string
        /// overload, storePath isn't checked for null or empty. Returns false for Guid.Empty or an
        /// error and true otherwise.
        /// </summary>
        public static bool SetStorePath(Guid storeGUID, string storePath)
        {
            if (Guid.Empty == storeGUID)
            {
                return false;
            }
            try
            {
                int index = -1;
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT ID FROM tblStoreIDToPath WHERE Guid=@guid";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@guid", storeGUID));
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    index = sqliteDataReader.GetInt32(0);
                                }
                            }

                            if (index >= 0)
                            {
                                sqliteCommand.CommandText = @"UPDATE tblStoreIDToPath SET Guid=@guid, PstPath=@path WHERE ID=@id";
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@guid", storeGUID));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@id", index));
                                sqliteCommand.ExecuteNonQuery();
                            }
                            else
                            {
                                // Positional insert: the values fill ID, PstID, PstPath and Guid
                                // in table order, so rows created here have a NULL PstID and get a
                                // new ID from the NULL first value.
                                sqliteCommand.CommandText = @"REPLACE INTO tblStoreIDToPath VALUES(NULL, NULL, @path, @guid)";
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@guid", storeGUID));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                                sqliteCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reverse lookup: the Guid stored for a PstPath, or Guid.Empty for an empty path, no row,
        /// a NULL Guid or an error. Only the first row with that path is read; rows inserted by
        /// SetStorePath(string) have a NULL Guid and so yield Guid.Empty.
        /// </summary>
        public static Guid GetStoreGUID(string storePath)
        {
            Guid storeGUID = Guid.Empty;
            if (string.IsNullOrEmpty(storePath))
            {
                return storeGUID;
            }

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT Guid FROM tblStoreIDToPath WHERE PstPath=@path";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    if (!sqliteDataReader.IsDBNull(0))
                                    {
                                        storeGUID = sqliteDataReader.GetGuid(0);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return storeGUID;
        }

        /// <summary>
        /// Builds a map from each left store GUID to its right store GUID from all tblSync rows.
        /// Rows where either GUID is NULL or empty are skipped, and when a left GUID appears more
        /// than once, the first row read wins. Example: rows (A, B), (A, C) and (D, NULL) give { A:
        /// B }. On an error the dictionary comes back holding whatever was added before it.
        /// </summary>
        public static Dictionary<Guid, Guid> GetStoreIDList()
        {
            Dictionary<Guid, Guid> storeGUIDList = new Dictionary<Guid, Guid>();
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = string.Format("SELECT Guid1, Guid2 FROM tblSync");
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                while (sqliteDataReader.Read())
                                {
                                    Guid leftStoreGUID = Guid.Empty;
                                    Guid rightStoreGUID = Guid.Empty;

                                    if (!sqliteDataReader.IsDBNull(0))
                                    {
                                        leftStoreGUID = sqliteDataReader.GetGuid(0);
                                    }

                                    if (!sqliteDataReader.IsDBNull(1))
                                    {
                                        rightStoreGUID = sqliteDataReader.GetGuid(1);
                                    }
                                    
                                    // Guid.Empty counts as missing, like NULL. The ContainsKey
                                    // check keeps Dictionary.Add from throwing on a repeated left
                                    // GUID.
                                    if (Guid.Empty != leftStoreGUID && Guid.Empty != rightStoreGUID && !storeGUIDList.ContainsKey(leftStoreGUID))
                                    {
                                        storeGUIDList.Add(leftStoreGUID, rightStoreGUID);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return storeGUIDList;
        }
        #endregion


        #region Sync Info
        /// <summary>
        /// Reads the latest sync record, with the rule chosen by ScheduledSync. For scheduled syncs
        /// it takes the row with the latest SyncStartTime among rows with ScheduledSync 1 and the
        /// matching HistoryBackup flag; otherwise it takes the row with the latest SyncFinishTime
        /// among all rows that have one, whatever their scheduled and history flags. An empty
        /// profileName drops the profile filter instead of looking for NULL. The finish time is
        /// both returned and written to the out value, and exceptions reach the caller.
        /// </summary>
        public static DateTime GetSyncInformation(bool ScheduledSync, string profileName, bool historySync, out DateTime SyncStartTime, out DateTime SyncFinishTime)
        {
            SyncStartTime = default(DateTime);
            SyncFinishTime = default(DateTime);
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        FTLog.Debug(string.Format("[Database] Getting sync information. [ProfileName: {0}] - [ScheduledSync: {1}] - [HistorySync: {2}]", profileName, ScheduledSync, historySync));
                        if (ScheduledSync)
                        {
                            if (!string.IsNullOrEmpty(profileName))
                            {                      
                                // In SQLite a bare column next to a single MAX() takes its value
                                // from the row holding the maximum, so SyncFinishTime here belongs
                                // to the run that started last.
                                sqliteCommand.CommandText = string.Format("SELECT MAX(SyncStartTime), SyncFinishTime FROM tblSyncInfo WHERE ScheduledSync={0} AND ProfileName=@profileName AND HistoryBackup={1}",
                                                                        1,
                                                                        historySync? 1 : 0);
                                sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                            }
                            else
                            {
                                sqliteCommand.CommandText = string.Format("SELECT MAX(SyncStartTime), SyncFinishTime FROM tblSyncInfo WHERE ScheduledSync={0} AND HistoryBackup={1}",
                                                                        1,
                                                                        historySync? 1 : 0);
                            }
                        }
                        else
                        {
                            //get the latest sync information, not sync start time
                            if (!string.IsNullOrEmpty(profileName))
                            {
                                // The same SQLite rule from the other side: SyncStartTime comes
                                // from the row with the greatest SyncFinishTime, and rows still
                                // running, with a NULL finish time, are left out.
                                sqliteCommand.CommandText = "SELECT MAX(SyncFinishTime), SyncStartTime FROM tblSyncInfo WHERE (NOT (SyncFinishTime IS NULL)) AND ProfileName=@profileName";
                                sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                            }
                            else
                            {
                                sqliteCommand.CommandText = string.Format("SELECT MAX(SyncFinishTime), SyncStartTime FROM tblSyncInfo WHERE (NOT (SyncFinishTime IS NULL))");
                            }
                        }

                        sqliteConnection.Open();
                        // An aggregate query always returns exactly one row. When nothing matches,
                        // MAX is NULL, and the IsDBNull checks leave both outputs at
                        // default(DateTime).
                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                        {
                            if (ScheduledSync)
                            {
                                // A scheduled run that hasn't finished still yields its start
                                // time, paired with a default finish time.
                                if (sqliteDataReader.Read() && !sqliteDataReader.IsDBNull(0))
                                {
                                    // FromFileTime turns the stored UTC ticks back into local
                                    // time.
                                    SyncStartTime = DateTime.FromFileTime(sqliteDataReader.GetInt64(0));
                                    SyncFinishTime = sqliteDataReader.IsDBNull(1) ? default(DateTime) : DateTime.FromFileTime(sqliteDataReader.GetInt64(1));
                                }
                            }
                            else
                            {
                                // In the unscheduled query, column 0 is the finish time and column
                                // 1 the start time, so the indexes are swapped relative to the
                                // scheduled branch.
                                if (sqliteDataReader.Read() && !sqliteDataReader.IsDBNull(0) && !sqliteDataReader.IsDBNull(1))
                                {
                                    SyncStartTime = DateTime.FromFileTime(sqliteDataReader.GetInt64(1));
                                    SyncFinishTime = sqliteDataReader.IsDBNull(0) ? default(DateTime) : DateTime.FromFileTime(sqliteDataReader.GetInt64(0));
                                }
                            }                            
                        }
                    }
                }
            }
            FTLog.Debug(string.Format("[Database] Got sync information. [SyncStartTime: {0}] - [SyncFinishTime: {1}]", SyncStartTime, SyncFinishTime));
            return SyncFinishTime;
        }

        /// <summary>
        /// Writes one tblSyncInfo row in two steps. Called with no SyncInfoID or a negative one, it
        /// inserts a row holding the start time, flags, status and optional profile name, and
        /// returns the new row ID. Called later with that ID, it sets SyncFinishTime and SyncStatus
        /// on the row and returns -1. Example: a first call that returns 12, followed by a call
        /// with SyncInfoID 12, leaves one complete row. Errors go to FTLog.Error and give -1.
        /// </summary>
        public static long SetSyncInformation(long? SyncInfoID, bool ScheduledSync, string profileName, bool historySync, DateTime SyncStartTime, DateTime SyncFinishTime, int syncStatus)
        {
            long rowID = -1;

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();

                            if (!SyncInfoID.HasValue || SyncInfoID < 0)
                            {
                                //insert new sync info, only SyncStartTime is assigned.
                                FTLog.Debug(string.Format("[Database] Inserting sync information. [SyncStartTime: {0}] - [SyncStatus: {1}] - [ProfileName: {2}] - [ScheduledSync: {3}] - [HistorySync: {4}]", SyncStartTime, syncStatus, profileName, ScheduledSync, historySync));
                                // Without a profile name the ProfileName column is left out and
                                // defaults to NULL. Such a row then shows up only in queries with
                                // no profile filter, such as GetSyncInformation with an empty
                                // profile name.
                                if (!string.IsNullOrEmpty(profileName))
                                {                                    
                                    sqliteCommand.CommandText = string.Format("INSERT INTO tblSyncInfo (SyncStartTime,  ScheduledSync, ProfileName, HistoryBackup, SyncStatus) VALUES ({0}, {1}, @profileName, {2}, {3})",
                                                                                SyncStartTime.ToFileTime(),
                                                                                ScheduledSync ? 1 : 0,
                                                                                historySync? 1 : 0,
                                                                                syncStatus);
                                    sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                                }
                                else
                                {
                                    sqliteCommand.CommandText = string.Format("INSERT INTO tblSyncInfo (SyncStartTime,  ScheduledSync, HistoryBackup, SyncStatus) VALUES ({0}, {1}, {2}, {3})",
                                                                                SyncStartTime.ToFileTime(),
                                                                                ScheduledSync ? 1 : 0,
                                                                                historySync ? 1 : 0,
                                                                                syncStatus);
                                }
                                sqliteCommand.ExecuteNonQuery();

                                // last_insert_rowid() is tracked per connection, so it runs on the
                                // same connection right after the INSERT; inserts made on other
                                // connections don't change the value read here.
                                sqliteCommand.CommandText = @"SELECT last_insert_rowid();";
                                using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                {
                                    if (sqliteDataReader.Read())
                                    {
                                        rowID = sqliteDataReader.GetInt64(0);
                                    }
                                }
                            }
                            else
                            {
                                //if the record exists, update it.
                                FTLog.Debug(string.Format("[Database] Updating sync information. [SyncFinishTime: {0}] - [SyncStatus: {1}]", SyncFinishTime, syncStatus));
                                if (ScheduledSync)
                                {
                                    // An ID that matches no row updates nothing and raises no
                                    // error; rowID stays -1 on this path either way.
                                    sqliteCommand.CommandText = string.Format("UPDATE tblSyncInfo SET SyncFinishTime = {0}, SyncStatus = {1} WHERE ID = {2}",
                                                                                SyncFinishTime.ToFileTime(),
                                                                                syncStatus,                                                                                
                                                                                SyncInfoID);
                                }
                                else
                                {
                                    sqliteCommand.CommandText = string.Format("UPDATE tblSyncInfo SET SyncFinishTime = {0}, SyncStatus = {1} WHERE ID = {2}",
                                                                                SyncFinishTime.ToFileTime(),
                                                                                syncStatus,
                                                                                SyncInfoID);
                                }
                                sqliteCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
                FTLog.Debug("[Database] Insert/Update sync information succeeded.");
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
            // -1 unless a new row was inserted and its ID read back.
            return rowID;
        }

        /// <summary>
        /// Get sync schedule, hasValue is false if not found
        /// </summary>
        /// <returns></returns>
        public static DateTime GetSyncSchedule(string profileName, bool historyBackup, out bool hasValue)
        {
            // Both outputs are set before the try, so an error leaves hasValue false and the
            // result at default(DateTime).
            hasValue = false;
            DateTime syncScheduleTime = default(DateTime);
            
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            //get the latest sync schedule
                            if (!string.IsNullOrEmpty(profileName))
                            {
                                // A named profile is matched through the parameter; without a
                                // name, only rows whose ProfileName is NULL count, which is how
                                // SetSyncSchedule stores an unnamed schedule. HistorySync keeps
                                // the history-backup schedule apart from the regular one.
                                sqliteCommand.CommandText = string.Format("SELECT NextSyncTime FROM tblSyncSchedule WHERE ProfileName=@profileName AND HistorySync={0}", 
                                                                         historyBackup ? 1 : 0);
                                sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                            } else
                            {
                                sqliteCommand.CommandText = string.Format("SELECT NextSyncTime FROM tblSyncSchedule WHERE (ProfileName IS NULL) AND HistorySync={0}", historyBackup ? 1 : 0);
                            }

                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                // HasRows reflects whether a row exists, not whether it holds a
                                // time: after ResetSyncSchedule sets a named profile's
                                // NextSyncTime to NULL, hasValue is true while the returned time
                                // stays default(DateTime).
                                hasValue = sqliteDataReader.HasRows;
                                if (sqliteDataReader.Read() && !sqliteDataReader.IsDBNull(0))
                                {
                                    syncScheduleTime = DateTime.FromFileTime(sqliteDataReader.GetInt64(0));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return syncScheduleTime;
        }

        /// <summary>
        /// Clears NextSyncTime on a profile's schedule rows for one history flag and keeps the
        /// rows. A null profileName is bound as the empty string, so the filter matches rows whose
        /// ProfileName is the empty string, not rows where it is NULL.
        /// </summary>
        public static void ResetSyncSchedule(string profileName, bool historyBackup)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();
                            sqliteCommand.CommandText = string.Format("UPDATE tblSyncSchedule SET NextSyncTime = NULL WHERE ProfileName = @profileName AND HistorySync = {0}", historyBackup ? 1 : 0);
                            sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Inserts a new schedule row on every call and never updates one, so a profile that
        /// already has a row gets another. UpdateSyncSchedule changes existing rows, and
        /// GetSyncSchedule reports through hasValue whether a row exists. An unnamed profile is
        /// stored with ProfileName NULL.
        /// </summary>
        public static void SetSyncSchedule(string profileName, DateTime nextSyncTime, bool historyBackup)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();

                            if (!string.IsNullOrEmpty(profileName))
                            {
                                sqliteCommand.CommandText = string.Format("INSERT INTO tblSyncSchedule (NextSyncTime, ProfileName, HistorySync) VALUES ({0}, @profileName, {1})",
                                                                          nextSyncTime.ToFileTime(),
                                                                          historyBackup? 1 : 0);
                                sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                            }
                            else
                            {
                                sqliteCommand.CommandText = string.Format("INSERT INTO tblSyncSchedule (NextSyncTime, HistorySync) VALUES ({0}, {1})",
                                                                            nextSyncTime.ToFileTime(),
                                                                            historyBackup? 1 : 0);
                            }
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Sets NextSyncTime on every schedule row for the profile and history flag. If none
        /// exists, nothing is written and no error is raised. An empty profile name targets the
        /// rows with a NULL ProfileName, the same rule GetSyncSchedule uses.
        /// </summary>
        public static void UpdateSyncSchedule(string profileName, DateTime nextSyncTime, bool historyBackup)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();
                            if (!string.IsNullOrEmpty(profileName))
                            {                         
                                sqliteCommand.CommandText = string.Format("UPDATE tblSyncSchedule SET NextSyncTime = {0} WHERE ProfileName=@profileName AND HistorySync={1}", 
                                                                          nextSyncTime.ToFileTime(), 
                                                                          historyBackup ? 1 : 0);
                                sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                            }
                            else
                            {
                                sqliteCommand.CommandText = string.Format("UPDATE tblSyncSchedule SET NextSyncTime = {0} WHERE (ProfileName IS NULL) AND HistorySync={1}", 
                                                                          nextSyncTime.ToFileTime(),
                                                                          historyBackup ? 1 : 0);
                            }
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Returns the stored hash for a store path under one profile, or the empty string for an
        /// empty path, no row or an error. Trailing backslashes are removed first, so "dir\" and
        /// "dir" find the same row, the form SetStoreHash stores. Only the first matching row is
        /// read.
        /// </summary>
        public static string GetStoreHash(string storePath, string profileName)
        {
            string fileHash = string.Empty;
            if (string.IsNullOrEmpty(storePath))
            {
                return string.Empty;
            }

            if (storePath.EndsWith("\\"))
            {
                storePath = storePath.TrimEnd('\\');
            }

            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT Hash FROM tblStoreHashes WHERE StorePath=@path AND ProfileName=@profileName";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@profileName", profileName));
                            
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    fileHash = sqliteDataReader.GetString(0);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }

            return fileHash;
        }

        /// <summary>
        /// Stores a hash for a store path and profile: updates the Hash of an existing row or
        /// inserts a new one. A null or empty path or hash is ignored without touching the
        /// database. Errors go to FTLog.Error and aren't reported to the caller.
        /// </summary>
        public static void SetStoreHash(string storePath, string fileHash, string profileName)
        {
            if (string.IsNullOrEmpty(storePath) || string.IsNullOrEmpty(fileHash))
            {
                return;
            }

            // Kept without trailing backslashes, the form GetStoreHash looks up.
            storePath = storePath.TrimEnd('\\');

            try
            {
                int index = -1;
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteCommand.CommandText = @"SELECT ID FROM tblStoreHashes WHERE StorePath=@path AND ProfileName=@profileName";
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                            sqliteCommand.Parameters.Add(new SQLiteParameter("@profileName", profileName));
                            
                            sqliteConnection.Open();
                            using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                            {
                                if (sqliteDataReader.Read())
                                {
                                    index = sqliteDataReader.GetInt32(0);
                                }
                            }

                            if (index >= 0)
                            {
                                // Same quoted-ID form as in GetFoldersHash; the INTEGER affinity
                                // of ID makes '5' match row 5.
                                sqliteCommand.CommandText = string.Format("UPDATE tblStoreHashes SET Hash=@hash WHERE ID='{0}'", index);
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@hash", fileHash));
                                sqliteCommand.ExecuteNonQuery();
                            }
                            else
                            {
                                // Positional insert in table order ID, StorePath, Hash,
                                // ProfileName, where ProfileName is the column CreateDB appends
                                // last.
                                sqliteCommand.CommandText = @"REPLACE INTO tblStoreHashes VALUES(NULL, @path, @hash, @profileName)";
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@hash", fileHash));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@path", storePath));
                                sqliteCommand.Parameters.Add(new SQLiteParameter("@profileName", profileName));
                                sqliteCommand.ExecuteNonQuery();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }        

        /// <summary>
        /// Appends one report row per call and never updates an existing one. The insert runs in a
        /// transaction, and an exception rolls it back without reaching FTLog.Error, so the caller
        /// gets no sign of a failed save.
        /// </summary>
        public static void SetReport(string profileName, LogReport report, bool reported)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();

                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;

                                    // Eleven positional values in the column order CreateDB
                                    // produces, with ProfileName last because it is added by ALTER
                                    // TABLE. DBNull for the ID lets SQLite assign the next one.
                                    sqliteCommand.CommandText = string.Format("INSERT INTO tblReports VALUES(@rowId, @reportTime, @backupStatus, @backupSize, @filesTotal, @newItems, @modifiedItems, @deletedItems, @duration, @reported, @profileName)");
                                    sqliteCommand.Parameters.AddWithValue("@rowId", DBNull.Value);
                                    // Report time in file-time ticks; GetUnreportedLogs reads it
                                    // back with FromFileTime.
                                    sqliteCommand.Parameters.AddWithValue("@reportTime", report.ReportTime.ToFileTime());
                                    sqliteCommand.Parameters.AddWithValue("@backupStatus", (int)report.BackupStatus);
                                    sqliteCommand.Parameters.AddWithValue("@backupSize", report.BackupSize);
                                    sqliteCommand.Parameters.AddWithValue("@filesTotal", report.FilesTotal);
                                    sqliteCommand.Parameters.AddWithValue("@newItems", report.NewItems);
                                    sqliteCommand.Parameters.AddWithValue("@modifiedItems", report.ModifiedItems);
                                    sqliteCommand.Parameters.AddWithValue("@deletedItems", report.DeletedItems);
                                    // Duration is stored in whole seconds: the cast drops the
                                    // fraction, so 90.7 seconds is saved as 90.
                                    sqliteCommand.Parameters.AddWithValue("@duration", (long)report.Duration.TotalSeconds);
                                    sqliteCommand.Parameters.AddWithValue("@reported", reported ? 1 : 0);
                                    sqliteCommand.Parameters.AddWithValue("@profileName", profileName);
                                    sqliteCommand.ExecuteNonQuery();
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }
        
        /// <summary>
        /// Counts a profile's reports that aren't yet marked as reported, treating a NULL flag as
        /// not reported. COUNT(*) always returns one row, so the loop assigns once. The result is 0
        /// both for no rows and for an error, which is rolled back without reaching FTLog.Error. A
        /// null profile name is matched as the empty string.
        /// </summary>
        public static int GetUnreportedCount(string profileName)
        {
            int count = 0;
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;
                                    sqliteCommand.CommandText = "SELECT COUNT(*) FROM tblReports WHERE profileName = @profileName AND (reported = 0 OR reported IS NULL)";
                                    sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                                    using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                    {
                                        while (sqliteDataReader.Read())
                                        {
                                            count = sqliteDataReader.GetInt32(0);
                                        }
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
            return count;
        }

        /// <summary>
        /// Get a collection of reports ordered from latest event
        /// </summary>
        /// <returns></returns>
        public static void GetUnreportedLogs(string profileName, ref Dictionary<string, List<LogReport>> report, ref List<int> ids)
        {
            // Appends to the caller's dictionary and ID list instead of replacing them, so several
            // calls can fill the same pair before one SetReported call marks every collected ID.
            // Reports go under the key profileName, and an ID already in the list isn't added
            // again. Errors are rolled back without reaching FTLog.Error; anything added before
            // the failure stays in the lists.
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();

                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    sqliteCommand.Transaction = sqliteTransaction;
                                    // Descending reportTime returns the newest report first, so
                                    // each list keeps that order as long as it was empty before
                                    // the call.
                                    sqliteCommand.CommandText = "SELECT t1.[ID], t1.[backupSize], t1.[backupStatus], t1.[deletedItems], t1.[duration], t1.[filesTotal], t1.[modifiedItems], t1.[newItems], t1.[reportTime] FROM [tblReports] AS t1 WHERE t1.[ProfileName] = @profileName AND(t1.[reported] = 0 OR t1.[reported] IS NULL) ORDER BY t1.[reportTime] DESC";
                                    sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                                    using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                                    {
                                        while (sqliteDataReader.Read())
                                        {
                                            LogReport reportItem = new LogReport();
                                            int id = sqliteDataReader.GetInt32(0);
                                            // NULL columns become sentinels rather than zero:
                                            // int.MinValue for the counts and size,
                                            // ClientStatus.Unknown for the status,
                                            // TimeSpan.MinValue for the duration and
                                            // DateTime.MinValue for the time. Code reading these
                                            // reports has to treat those values as missing.
                                            reportItem.BackupSize = sqliteDataReader.IsDBNull(1) ? int.MinValue : sqliteDataReader.GetInt64(1);
                                            reportItem.BackupStatus = sqliteDataReader.IsDBNull(2) ? ClientStatus.Unknown : (ClientStatus)sqliteDataReader.GetInt32(2);
                                            reportItem.DeletedItems = sqliteDataReader.IsDBNull(3) ? int.MinValue : sqliteDataReader.GetInt32(3);
                                            reportItem.Duration = sqliteDataReader.IsDBNull(4) ? TimeSpan.MinValue : TimeSpan.FromSeconds(sqliteDataReader.GetInt64(4));
                                            reportItem.FilesTotal = sqliteDataReader.IsDBNull(5) ? int.MinValue : sqliteDataReader.GetInt32(5);
                                            reportItem.ModifiedItems = sqliteDataReader.IsDBNull(6) ? int.MinValue : sqliteDataReader.GetInt32(6);
                                            reportItem.NewItems = sqliteDataReader.IsDBNull(7) ? int.MinValue : sqliteDataReader.GetInt32(7);
                                            // FromFileTime gives local time; the kind is then set
                                            // to Unspecified, so the value keeps the local clock
                                            // reading but no longer carries a Local kind.
                                            reportItem.ReportTime = sqliteDataReader.IsDBNull(8) ? DateTime.MinValue : DateTime.SpecifyKind(DateTime.FromFileTime(sqliteDataReader.GetInt64(8)), DateTimeKind.Unspecified);
                                            reportItem.ProfileName = profileName;

                                            if (!report.ContainsKey(profileName)) {
                                                report.Add(profileName, new List<LogReport>());
                                            }
                                            // List.Contains compares with LogReport's Equals, so
                                            // that method decides what counts as a report already
                                            // in the list.
                                            if (!report[profileName].Contains(reportItem))
                                            {
                                                report[profileName].Add(reportItem);
                                            } 
                                                
                                            if (!ids.Contains(id))
                                            {
                                                ids.Add(id);
                                            }
                                        }
                                    }
                                }

                                sqliteTransaction.Commit();
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }        

        /// <summary>
        /// Marks each listed report ID as reported, all inside one transaction. A failure rolls
        /// back every update made by this call and isn't passed to FTLog.Error. An empty list
        /// commits without changes.
        /// </summary>
        public static void SetReported(List<int> ids)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        sqliteConnection.Open();
                        using (SQLiteTransaction sqliteTransaction = sqliteConnection.BeginTransaction())
                        {
                            try
                            {
                                using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                                {
                                    foreach (int id in ids)
                                    {
                                        sqliteCommand.CommandText = @"UPDATE tblReports SET reported = 1 WHERE ID = @id";
                                        sqliteCommand.Parameters.AddWithValue("@id", id);
                                        sqliteCommand.ExecuteNonQuery();
                                    }
                                }
                                sqliteTransaction.Commit();                                
                            }
                            catch
                            {
                                sqliteTransaction.Rollback();
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// Get last backup start time, includes interrupted backup
        /// </summary>
        /// <param name="profileName"></param>
        /// <returns></returns>
        public static DateTime GetLastBackupStartTime(string profileName)
        {
            // DateTime.MinValue is the answer when the profile has no sync rows or only NULL start
            // times, since MAX skips NULLs. There is no try/catch, so errors reach the caller, and
            // a null profile name is matched as the empty string.
            DateTime value = DateTime.MinValue;
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        sqliteCommand.CommandText = "SELECT MAX(SyncStartTime) FROM tblSyncInfo WHERE ProfileName = @profileName";
                        sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                        sqliteConnection.Open();
                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                        {
                            if (sqliteDataReader.Read())
                            {
                                if (!sqliteDataReader.IsDBNull(0))
                                {
                                    value = DateTime.FromFileTime(sqliteDataReader.GetInt64(0));
                                }
                            }
                        }
                    }
                }
            }
            return value;
        }

        /// <summary>
        /// Sets SyncStatus on one tblSyncInfo row by its ID, such as the ID SetSyncInformation
        /// returned when it inserted the row. An ID that matches no row updates nothing; errors go
        /// to FTLog.Error.
        /// </summary>
        public static void UpdateLastBackupSyncStatus(long syncInfoId, int syncStatus)
        {
            try
            {
                using (SQLiteConnection sqliteConnection = GetSqlConnection())
                {
                    lock (dbLock)
                    {
                        using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                        {
                            sqliteConnection.Open();
                            sqliteCommand.CommandText = string.Format("UPDATE tblSyncInfo SET SyncStatus = {0} WHERE ID = {1}",
                                                                    syncStatus,
                                                                    syncInfoId);
                            sqliteCommand.ExecuteNonQuery();
                        }
                    }
                }
            }
            catch (Exception e)
            {
                FTLog.Error(e);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="profileName"></param>
        /// <param name="allowNull">If true, we get the value of last attempt, regardless to success or not.</param>
        /// <returns></returns>
        public static int GetLastBackupSyncStatus(string profileName, bool allowNull)
        {
            // 0 is returned when the profile has no rows or the newest row's SyncStatus is NULL,
            // so the same 0 stands for both "status 0" and "nothing found". There is no try/catch,
            // so errors reach the caller.
            int syncStatus = 0;
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        if (!allowNull)
                        {
                            // With allowNull false, rows with a NULL SyncStartTime are excluded.
                            // In the other query SQLite sorts NULL below every value, so
                            // descending order puts such rows last, and one is chosen only when
                            // none of the profile's rows has a start time.
                            sqliteCommand.CommandText = "SELECT SyncStatus FROM tblSyncInfo WHERE ProfileName = @profileName AND (NOT (SyncStartTime IS NULL)) ORDER BY SyncStartTime DESC LIMIT 1";
                        } else
                        {
                            sqliteCommand.CommandText = "SELECT SyncStatus FROM tblSyncInfo WHERE ProfileName = @profileName ORDER BY SyncStartTime DESC LIMIT 1";
                        }
                        sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                        
                        sqliteConnection.Open();
                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                        {
                            if (sqliteDataReader.Read())
                            {
                                if (!sqliteDataReader.IsDBNull(0))
                                {
                                    syncStatus = sqliteDataReader.GetInt32(0);
                                }
                            }
                        }
                    }
                }
            }
            return syncStatus;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="profileName"></param>
        /// <param name="allowNull">If true, return datetime min even if it has no value</param>
        /// <returns></returns>
        public static DateTime GetLastBackupFinishTime(string profileName, bool allowNull)
        {
            // MAX skips NULL finish times, so runs that never finished don't supply the value;
            // with no finished run the result is DateTime.MinValue. FromFileTime returns local
            // time, and exceptions reach the caller.
            DateTime value = DateTime.MinValue;
            using (SQLiteConnection sqliteConnection = GetSqlConnection())
            {
                lock (dbLock)
                {
                    using (SQLiteCommand sqliteCommand = sqliteConnection.CreateCommand())
                    {
                        if (allowNull)
                        {
                            sqliteCommand.CommandText = "SELECT MAX(SyncFinishTime) FROM tblSyncInfo WHERE ProfileName = @profileName";
                        }
                        else
                        {
                            sqliteCommand.CommandText = "SELECT MAX(SyncFinishTime) FROM tblSyncInfo WHERE ProfileName = @profileName AND (NOT (SyncFinishTime IS NULL))";
                        }
                        sqliteCommand.Parameters.AddWithValue("@profileName", profileName ?? string.Empty);
                        sqliteConnection.Open();
                        using (SQLiteDataReader sqliteDataReader = sqliteCommand.ExecuteReader())
                        {
                            if (sqliteDataReader.Read())
                            {
                                if (!sqliteDataReader.IsDBNull(0))
                                {
                                    value = DateTime.FromFileTime(sqliteDataReader.GetInt64(0));
                                }
                            }
                        }
                    }
                }
            }
            return value;
        }
        #endregion
    }
}

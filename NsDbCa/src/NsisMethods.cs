/*
 * Reads and upgrades a database's version for an installer caller, and reports results as object
 * arrays instead of throwing. GetSoshDbVersion opens a SQL-login connection and reads db_version.
 * PatchSoshDb connects through SMO, takes a full backup of the catalog, runs the embedded patch
 * script, and then stores the new version string. Both methods turn any exception into status -1
 * plus a message, built by walking the inner-exception chain.
 */
namespace NsDbCa {
    using System;
    using System.Data.SqlClient;
    using System.Globalization;
    using System.Text;
    using Microsoft.SqlServer.Management.Common;
    using Microsoft.SqlServer.Management.Smo;
    using NsDbCa.Properties;

    public static class NsisMethods {
        /// <summary>
        /// Only the first returned row is read, so if there are several rows, the one used depends
        /// on the server's row order.
        /// </summary>
        private const string _SQL_SELECT_DB_VERSION = "SELECT db_version FROM application_settings";

        public static object[] GetSoshDbVersion(int hwndParent,
            string server, string catalog, string user, string pwd) {

            SqlConnectionStringBuilder sb = new SqlConnectionStringBuilder();

            sb.UserID = user;
            sb.Password = pwd;
            sb.DataSource = server;
            sb.InitialCatalog = catalog;

            string dbVersion = string.Empty;
            int status = 0;

            try {
                using (SqlConnection cn = new SqlConnection(sb.ConnectionString)) {
                    cn.Open();

                    SqlCommand cmd = new SqlCommand(NsisMethods._SQL_SELECT_DB_VERSION, cn);

                    using (SqlDataReader sdr = cmd.ExecuteReader()) {
                        // The result of Read is not checked; with no rows, or a NULL value,
                        // GetString throws, and the caller gets -1 and the exception text.
                        sdr.Read();

                        dbVersion = sdr.GetString(0);

                        sdr.Close();
                    }
                }
            }
            catch (Exception ex) {
                dbVersion = NsisMethods._getExceptionInfo(ex);
                status = -1;
            }

            // Element 0 is the status, 0 on success or -1 on failure; element 1 is the version or
            // the exception text.
            return (new object[] { status, dbVersion });
        }

        public static object[] PatchSoshDb(int hwndParent,
            string server, string catalog, string user, string pwd, string version) {

            ServerConnection sc = null;

            try {
                sc = new ServerConnection(server, user, pwd);
                sc.Connect();

                Server svr = new Server(sc);

                // The backup runs before any script, so a failed backup stops the method before
                // any schema change is made.
                _backupDatabase(svr, catalog);

                StringBuilder sb = new StringBuilder(256);
                // GO ends the batch, and the USE sets the database context that the following
                // script runs in on this same connection.
                sb.Append("USE ").Append(_quoteName(catalog)).Append("\r\nGO");

                sc.ExecuteNonQuery(sb.ToString(), ExecutionTypes.Default);

                string ddl = Resources.PatchDb;

                sc.ExecuteNonQuery(ddl, ExecutionTypes.Default);

                sb = new StringBuilder(256);
                // USE is issued again so the version update targets the catalog even if the patch
                // script switched databases.
                sb.Append("USE ").Append(_quoteName(catalog)).Append("\r\n");
                // Quotes are doubled inside the literal, so a version like 5.1'a is stored as
                // 5.1'a; the update has no WHERE and sets every row.
                sb.Append("UPDATE application_settings SET db_version = '").Append(_quoteLiteral(version)).Append("'\r\nGO");

                sc.ExecuteNonQuery(sb.ToString(), ExecutionTypes.Default);
            }
            catch (Exception ex) {
                string msg = NsisMethods._getExceptionInfo(ex);
                return (new object[] { -1, msg });
            }
            finally {
                // This runs on both paths, including after the catch has already returned its
                // failure array.
                if (sc != null) {
                    sc.Disconnect();
                }
            }

            // On success the array has only the status, unlike GetSoshDbVersion, which also
            // returns the version.
            return (new object[] { 0 });
        }

        private static string _quoteName(string name) {
            if (name == null) {
                return (string.Empty);
            }

            // Closing brackets are doubled, so a]b becomes [a]]b]; a null name gives an empty
            // string.
            return ("[" + name.Replace("]", "]]") + "]");
        }

        private static string _quoteLiteral(string value) {
            if (value == null) {
                return (string.Empty);
            }

            return (value.Replace("'", "''"));
        }

        private static string _getExceptionInfo(Exception ex) {
            StringBuilder sb = new StringBuilder(512);

            NsisMethods._formatException(ex, sb, 0);

            return (sb.ToString());
        }

        /// <summary>
        /// The outermost exception is labelled EXCEPTION and each nested one INNER EXCEPTION, and
        /// only the innermost exception's stack trace is added.
        /// </summary>
        private static void _formatException(Exception ex, StringBuilder sb, int depth) {
            if (ex == null) {
                return;
            }

            if (depth == 0) {
                sb.Append("EXCEPTION: ");
            }
            else {
                sb.Append("INNER EXCEPTION: ");
            }

            sb.Append(ex.GetType().ToString()).Append(Environment.NewLine)
                .Append(ex.Message).Append(Environment.NewLine);

            if (ex.InnerException != null) {
                _formatException(ex.InnerException, sb, depth + 1);
            }
            else {
                sb.Append("STACK TRACE: ").Append(ex.StackTrace);
            }
        }

        private static void _backupDatabase(Server svr, string catalog) {
            // Ticks make each backup file name distinct across runs, e.g. a catalog "App" gives
            // App_638…bak. A name with no folder is written by the server to its own default backup
            // folder, which it can reach wherever it runs.
            string bakfile = string.Format("{0}_{1}.bak", catalog, DateTime.Now.Ticks.ToString(CultureInfo.InvariantCulture));

            Backup b = new Backup();

            b.Database = catalog;
            // Initialize makes the backup overwrite any existing backup sets in the file rather
            // than append to them.
            b.Initialize = true;
            b.Devices.AddDevice(bakfile, DeviceType.File);
            b.Action = BackupActionType.Database;

            b.SqlBackup(svr);
        }
    }

}

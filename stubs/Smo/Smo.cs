// Stand-in for SQL Server Management Objects (SMO): the served package's .NET Framework build needs
// a Windows-only native library and SQL Server's own catalogs. Just the members NsDbCa calls, doing
// the work over System.Data.SqlClient.
namespace Microsoft.SqlServer.Management.Common {
    using System.Data.SqlClient;
    using System.Text.RegularExpressions;

    public enum ExecutionTypes { Default }

    public class ServerConnection {
        public ServerConnection(string serverInstance, string userName, string password) {
            SqlConnectionStringBuilder sb = new SqlConnectionStringBuilder();
            sb.DataSource = serverInstance;
            sb.UserID = userName;
            sb.Password = password;
            SqlConnectionObject = new SqlConnection(sb.ConnectionString);
        }

        internal SqlConnection SqlConnectionObject { get; private set; }

        public void Connect() {
            SqlConnectionObject.Open();
        }

        public void Disconnect() {
            SqlConnectionObject.Close();
        }

        /// <summary>
        /// Splits the script on lines holding only GO and runs each batch on this one connection.
        /// </summary>
        public int ExecuteNonQuery(string sqlCommand, ExecutionTypes executionType) {
            int count = 0;
            foreach (string batch in Regex.Split(sqlCommand, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase)) {
                if (batch.Trim().Length > 0) {
                    count += new SqlCommand(batch, SqlConnectionObject).ExecuteNonQuery();
                }
            }
            return (count);
        }
    }
}

namespace Microsoft.SqlServer.Management.Smo {
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using Microsoft.SqlServer.Management.Common;

    public enum DeviceType { File }

    public enum BackupActionType { Database }

    public class Server {
        public Server(ServerConnection serverConnection) {
            ConnectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext { get; private set; }
    }

    public class BackupDeviceList : List<string> {
        /// <summary>
        /// The device type is ignored and every entry is taken as a disk file name, whereas SMO
        /// uses the type it is given.
        /// </summary>
        public void AddDevice(string name, DeviceType deviceType) {
            Add(name);
        }
    }

    public class Backup {
        public Backup() {
            Devices = new BackupDeviceList();
        }

        public string Database { get; set; }

        public bool Initialize { get; set; }

        public BackupActionType Action { get; set; }

        public BackupDeviceList Devices { get; private set; }

        public void SqlBackup(Server srv) {
            SqlCommand cmd = new SqlCommand("BACKUP DATABASE @database TO DISK = @disk" + (Initialize ? " WITH INIT" : ""),
                srv.ConnectionContext.SqlConnectionObject);
            cmd.Parameters.AddWithValue("@database", Database);
            // Only the first device is written and Action is not read, whereas SMO backs up to
            // every device in the list.
            cmd.Parameters.AddWithValue("@disk", Devices[0]);
            cmd.ExecuteNonQuery();
        }
    }
}

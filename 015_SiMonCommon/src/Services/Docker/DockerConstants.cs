using Docker.DotNet;
using SiMon_Common.Models;

namespace SiMon_Common.Services.Docker
{
    /// <summary>
    /// Defaults for running SQL Server in a Docker container, with the port, password variables and
    /// volume mount paths.
    /// </summary>
    public static class DockerConstants
    {
        public static class SQLServer
        {
            /// <summary>
            /// Default SQL Server port.
            /// </summary>
            public const int Port = 1433;

            /// <summary>
            /// Environment variable name for the sa (administrator) password.
            /// </summary>
            public const string ENV_SA_Password = "SA_PASSWORD";
            /// <summary>
            /// Alternative environment variable name for the sa password, kept next to SA_PASSWORD
            /// so either name can be set.
            /// </summary>
            public const string ENV_SA_Password_Alternative = "MSSQL_SA_PASSWORD";

            /// <summary>
            /// Default mounting path for sql scripts volume mount.
            /// </summary>
            public const string ScriptsVolumePath = "/var/sqlscripts";

            /// <summary>
            /// Default mounting path for sql servers data volume mount.
            /// </summary>
            public const string DataVolumePath = "/var/opt/mssql/data";

            /// <summary>
            /// Default SQL file name for database initialisation.
            /// </summary>
            public const string InitDBScriptName = "init-db.sql";
        }
    }
}

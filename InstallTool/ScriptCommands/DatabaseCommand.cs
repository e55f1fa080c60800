/*
 * Runs SQL against a SQL Server database as an install step. The action picks a plain script file,
 * an encrypted script file or inline T-SQL text, and all three end in the same
 * ExecuteScript(string). That method splits the text into batches and runs them in order on one
 * connection and one command. It can store one value from the last batch's first row into the
 * command's output variable. Connection details, timeout and output column all come from the
 * command's parameters, which are read again on each access.
 */
using System;
using System.Data.SqlClient;
using Fendelor.InstallManager.InstallTool.Utility;
using System.Data;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    public class DatabaseCommand : ScriptCommandBase, IScriptCommand
    {
        private const int DefaultCommandTimeout = 30;

        /// <summary>
        /// the database
        /// </summary>
        protected string Catalog
        {
            get
            {
                return GetParam("catalog");
            } // get...
        } // Catalog...

        /// <summary>
        /// Get the SQL command
        /// </summary>
        protected string Command
        {
            get
            {
                return GetParam("Command");
            }
        } // Command...

        /// <summary>
        /// A connstring parameter is used verbatim and overrides everything else. Otherwise, when
        /// userid and dbpassword are both empty the connection uses Windows integrated security; in
        /// every other case it uses a SQL login with whatever values are present, even if one of
        /// them is empty.
        /// </summary>
        private string ConnectionString
        {
            get
            {
                string rString = string.Empty;
                if (!string.IsNullOrEmpty(ConnString))
                    rString = ConnString;
                else
                    if (DbPassword == string.Empty && UserID == string.Empty)
                        rString = string.Format("Data Source={0};Initial Catalog={1};Integrated Security=SSPI;", 
                            Server, Catalog);
                    else
                        rString = string.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};",
                            Server, Catalog, UserID, DbPassword);
                return rString;
            } // get...
        }

        private string ConnString
        {
            get
            {
                return GetParam("connstring");
            }
        } // ConnString...


        /// <summary>
        /// An empty value keeps the 30-second default. "45" gives 45 and "0" is accepted, while
        /// "-1" or "abc" throws with the line number.
        /// </summary>
        private int CmdTimeout
        {
            get
            {
                string timeOut = GetParam("cmdtimeout");
                int rVal = DefaultCommandTimeout;
                if (timeOut != string.Empty && (!Int32.TryParse(timeOut, out rVal) || rVal < 0))
                    throw new Exception(string.Format("Error on line {0}. Parameter cmdtimeout must be an integer >= 0", this.LineNumber));
                return rVal;
            }
        } // CmdTimeout...

        /// <summary>
        /// Database password
        /// </summary>
        protected string DbPassword
        {
            get
            {
                return GetParam("dbpassword");
            } // get...
        } // DbPassword...

        /// <summary>
        /// filename of script to execute
        /// </summary>
        protected string Filename
        {
            get
            {
                return GetParam("fileName");
            } // get...
        } // FileName...

        /// <summary>
        /// password for the script
        /// </summary>
        protected string ScriptPassword
        {
            get
            {
                return GetParam("scriptpassword");
            } // get...
        } // ScriptPassword...
        /// <summary>
        /// Name of the sql server
        /// </summary>
        protected string Server
        {
            get
            {
                return GetParam("server");
            } // get...
        } // Server...

        /// <summary>
        /// SQL server user id
        /// </summary>
        protected string UserID
        {
            get
            {
                return GetParam("userid");
            } // get...
        } // UserID...

        /// <summary>
        /// Returns an int when the text parses, to be used as a column ordinal, and otherwise the
        /// raw string, used as a column name: "2" gives 2, "Total" gives "Total".
        /// </summary>
        protected object VarOutIndex
        {
            get
            {
                object ret = GetParam("varoutindex");
                int index = 0;
                if((string)ret != String.Empty && Int32.TryParse((string)ret, out index))
                {
                    ret = index;
                }

                return ret;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DatabaseCommand"/> class.
        /// </summary>
        /// <param name="xml">The command XML.</param>
        /// <param name="context">Install Context</param>
        public DatabaseCommand(string xml, InstallToolContext context)
            : base(context)
        {
 			_installtype = eInstallType.Database;
            ParseXML(xml);
        }

         /// <summary>
        /// Call to launch the object
        /// </summary>
        public override void Start()
        {
            // Any action other than these three goes to InvalidAction. base.Start() is reached
            // only after the chosen action returns.
            switch (Action.ToLower())
            {
                case "script":
                    ExecuteScript();
                    break;
                case "securescript":
                    ExecuteSecureScript();
                    break;
                case "tsql":
                    ExecTSQL();
                    break;
                default:
                    InvalidAction();
                    break;

            } // switch...

            base.Start();
        } // Start...

        /// <summary>
        /// Runs specified script.
        /// </summary>
        private void ExecuteScript()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            System.IO.FileInfo fileInfo = new System.IO.FileInfo(Filename);
            string scriptString = fileInfo.OpenText().ReadToEnd();

            ExecuteScript(scriptString);
        } // ExecuteScript...

        // Executes encrypted script.
        private void ExecuteSecureScript()
        {
            InstallUtility.ValidateFile(Filename, LineNumber);
            string scriptPass = this.ScriptPassword;
            // Without a scriptpassword parameter, the file is decrypted with a built-in default
            // password.
            if (String.IsNullOrEmpty(scriptPass))
                scriptPass = @"SCRIPT_PASSWORD_PLACEHOLDER";
            string scriptString = FileUtility.DecryptFile(Filename, scriptPass).ReadToEnd();

            ExecuteScript(scriptString);
        }

        private void ExecTSQL()
        {
            InstallUtility.ValidateParameter(Command, "command", LineNumber);

            ExecuteScript(Command);
        }

        private void ExecuteScript(string scriptString)
        {
            // Batches run in the order SplitScript returns them and share one open connection, so
            // temporary objects or settings made by an earlier batch are visible to later ones.
            string[] sqlCmds = InstallUtility.SplitScript(scriptString);

            using (SqlConnection conn = new SqlConnection(ConnectionString))
            {
                conn.Open();
                if (conn.State != System.Data.ConnectionState.Open)
                {
                    throw new Exception(string.Format("Connection state not open for server {0}, database {1}: {2}", 
                        conn.DataSource, conn.Database, conn.State.ToString()));
                }
                using (SqlCommand command = new SqlCommand())
                {
                    command.Connection = conn;
                    // Reading CmdTimeout here means an invalid cmdtimeout throws only after the
                    // connection has opened.
                    command.CommandTimeout = this.CmdTimeout;

                    for (int i = 0; i < sqlCmds.Length;i++ )
                    {
                        string rSQL = sqlCmds[i];
                        command.CommandText = rSQL;
                        // Each reader is disposed before the next batch reuses the command, since
                        // one connection allows only one open reader by default.
                        using (SqlDataReader reader = command.ExecuteReader())
                        {
                            // Read() is called for every batch, but only the last batch's first
                            // row is used, and only when an output variable is named. With three
                            // batches, any rows from the first two are ignored.
                            if (reader.Read() && (i == sqlCmds.Length-1) && this.VarOut != String.Empty)
                            {
                                // varoutindex is checked only here, so a missing value fails only
                                // when a row actually came back.
                                InstallUtility.ValidateParameter(VarOutIndex, "varoutindex", LineNumber);
                                if (VarOutIndex is string)
                                {
                                    string varOutColumnName = (string)VarOutIndex;
                                    SetVarOut(reader[varOutColumnName]);
                                }
                                else
                                {
                                    int varOutColumn = (int)VarOutIndex;
                                    SetVarOut(reader[varOutColumn]);
                                }
                            }
                        } // using (SqlDataReader...)
                    } // foreach(string sql...)
                } // using(SqlCommand...)
            } // using(SqlConnection...)
        } // ExecuteScript...
    }
}

// Stand-in for ADO (the COM library ADODB), which cannot be had here: only the Connection, Command
// (with input text parameters) and Recordset members pdklib uses, over System.Data.SqlClient. The
// SQLOLEDB and ODBC connection strings pdklib builds are turned into SqlClient ones. As in ADO, a
// command that returns no rows still gives a (closed) Recordset, field names ignore case and NULL
// reads as DBNull.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace ADODB
{
    public enum ObjectStateEnum
    {
        adStateClosed = 0,
        adStateOpen = 1
    }

    public enum CursorLocationEnum
    {
        adUseServer = 2,
        adUseClient = 3
    }

    public enum CommandTypeEnum
    {
        adCmdText = 1,
        adCmdStoredProc = 4
    }

    public enum DataTypeEnum
    {
        adVarChar = 200
    }

    public enum ParameterDirectionEnum
    {
        adParamInput = 1
    }

    public class Parameter
    {
        public string Name { get; set; }
        public DataTypeEnum Type { get; set; }
        public ParameterDirectionEnum Direction { get; set; }
        public int Size { get; set; }
        public object Value { get; set; }
    }

    public class Parameters : List<Parameter>
    {
        public new void Append(Parameter parameter)
        {
            Add(parameter);
        }
    }

    public class Connection
    {
        internal SqlConnection Sql;

        /// <summary>
        /// Only stored here, and every result is loaded fully into memory, whereas in ADO it
        /// selects a client or server cursor.
        /// </summary>
        public CursorLocationEnum CursorLocation { get; set; }

        public int State
        {
            get { return Sql != null && Sql.State == ConnectionState.Open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed; }
        }

        /// <summary>
        /// Opens the connection; user and password, when given, replace those in the string.
        /// </summary>
        public void Open(string connectionString, string userID = "", string password = "")
        {
            SqlConnectionStringBuilder builder = Translate(connectionString);
            if (!string.IsNullOrEmpty(userID))
            {
                builder.UserID = userID;
                builder.Password = password ?? string.Empty;
                builder.IntegratedSecurity = false;
            }
            if (Sql != null)
                Sql.Dispose();
            Sql = new SqlConnection(builder.ConnectionString);
            Sql.Open();
        }

        /// <summary>
        /// Always throws in this stub, which has no BeginTrans, unlike ADO, where it rolls back the
        /// transaction that BeginTrans opened.
        /// </summary>
        public void RollbackTrans()
        {
            throw new InvalidOperationException("No transaction is active.");
        }

        public void Close()
        {
            if (Sql != null)
                Sql.Close();
        }

        /// <summary>
        /// SQLOLEDB ("Provider=...;UserId=...;Data Source=...;Initial Catalog=...") and ODBC
        /// ("DRIVER=...;SERVER=...;database=...") strings as SqlClient keywords.
        /// </summary>
        internal static SqlConnectionStringBuilder Translate(string connectionString)
        {
            SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder();
            foreach (string part in connectionString.Split(';'))
            {
                int equals = part.IndexOf('=');
                if (equals < 0)
                    continue;
                string key = part.Substring(0, equals).Trim().ToLowerInvariant();
                string value = part.Substring(equals + 1).Trim();
                switch (key)
                {
                    case "data source":
                    case "server":
                        builder.DataSource = value;
                        break;
                    case "initial catalog":
                    case "database":
                        builder.InitialCatalog = value;
                        break;
                    case "userid":
                    case "user id":
                    case "uid":
                        builder.UserID = value;
                        break;
                    case "password":
                    case "pwd":
                        builder.Password = value;
                        break;
                    case "integrated security":
                        builder.IntegratedSecurity = value.Equals("SSPI", StringComparison.OrdinalIgnoreCase) || value.Equals("true", StringComparison.OrdinalIgnoreCase);
                        break;
                    case "packet size":
                        builder.PacketSize = int.Parse(value);
                        break;
                }
            }
            return builder;
        }
    }

    public class Command
    {
        public string CommandText { get; set; }
        public CommandTypeEnum CommandType { get; set; }
        public int CommandTimeout { get; set; }
        public Connection ActiveConnection { get; set; }
        public bool NamedParameters { get; set; }
        public Parameters Parameters { get; private set; }

        public Command()
        {
            CommandType = CommandTypeEnum.adCmdText;
            CommandTimeout = 30;
            Parameters = new Parameters();
        }

        /// <summary>
        /// Type and Direction are kept but ignored: Execute binds every parameter as an input
        /// VarChar, whereas ADO uses the given type and direction.
        /// </summary>
        public Parameter CreateParameter(string name, DataTypeEnum type, ParameterDirectionEnum direction, int size, object value)
        {
            return new Parameter { Name = name, Type = type, Direction = direction, Size = size, Value = value };
        }

        /// <summary>
        /// Runs the command; the Recordset holds the first result set that has rows, or is closed.
        /// </summary>
        public Recordset Execute()
        {
            using (SqlCommand command = new SqlCommand(CommandText, ActiveConnection.Sql))
            {
                command.CommandType = CommandType == CommandTypeEnum.adCmdStoredProc ? System.Data.CommandType.StoredProcedure : System.Data.CommandType.Text;
                command.CommandTimeout = CommandTimeout;
                // Input text parameters, bound by name as SqlClient does for every procedure.
                foreach (Parameter parameter in Parameters)
                    command.Parameters.Add(parameter.Name, SqlDbType.VarChar, parameter.Size).Value = parameter.Value ?? DBNull.Value;
                // An empty result set is skipped, and when no set has rows a closed Recordset
                // comes back; ADO instead returns the first result set, open with EOF true when it
                // has no rows.
                using (SqlDataReader reader = command.ExecuteReader())
                {
                    do
                    {
                        DataTable table = new DataTable();
                        table.Load(reader);
                        if (table.Rows.Count > 0)
                            return new Recordset(table);
                    } while (!reader.IsClosed && reader.NextResult());
                }
            }
            return new Recordset();
        }
    }

    public class Field
    {
        readonly Recordset owner;
        readonly int ordinal;

        internal Field(Recordset owner, int ordinal)
        {
            this.owner = owner;
            this.ordinal = ordinal;
        }

        public object Value
        {
            get { return owner.Current[ordinal]; }
        }
    }

    public class Fields
    {
        readonly Recordset owner;

        internal Fields(Recordset owner) { this.owner = owner; }

        public Field this[object index]
        {
            get
            {
                DataColumnCollection columns = owner.Table.Columns;
                int ordinal = index is string ? columns.IndexOf((string)index) : Convert.ToInt32(index);
                if (ordinal < 0 || ordinal >= columns.Count)
                    throw new IndexOutOfRangeException("Item cannot be found in the collection: " + index);
                return new Field(owner, ordinal);
            }
        }

        public int Count { get { return owner.Table.Columns.Count; } }
    }

    public class Recordset
    {
        internal DataTable Table;
        int position;

        public Recordset() { }

        internal Recordset(DataTable table)
        {
            Table = table;
            Table.CaseSensitive = false;
        }

        internal DataRow Current
        {
            get
            {
                if (EOF)
                    throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return Table.Rows[position];
            }
        }

        public int State { get { return Table == null ? (int)ObjectStateEnum.adStateClosed : (int)ObjectStateEnum.adStateOpen; } }

        /// <summary>
        /// Only stored, with no effect on fetching, unlike ADO, where it sets how many rows are
        /// cached.
        /// </summary>
        public int CacheSize { get; set; }

        public bool EOF { get { return Table == null || position >= Table.Rows.Count; } }

        public int RecordCount { get { return Table == null ? -1 : Table.Rows.Count; } }

        public Fields Fields { get { return new Fields(this); } }

        public Field this[object index] { get { return Fields[index]; } }

        public void MoveNext()
        {
            if (EOF)
                throw new InvalidOperationException("Either BOF or EOF is True.");
            position++;
        }

        public void MoveFirst()
        {
            position = 0;
        }

        public void Close()
        {
            Table = null;
        }
    }
}

using System;
using System.Data;
using System.Data.Common;
using System.Xml;
using System.Configuration;
using System.Collections.ObjectModel;
using System.Text;
using Microsoft.Practices.EnterpriseLibrary.Data;

namespace Fendelor.Data
{
    /// <summary>
    /// Provides methods to perform database connection operations
    /// </summary>
    public class DatabaseConnection
    {
        /// <summary>
        /// Not read anywhere here. The timeout actually applied comes from prepareCommand.
        /// </summary>
        private const int commandTimeoutDefault = 30;

        #region Public DataSet Methods

        /// <summary>
        /// Gets a Microsoft dataset by calling a stored proc with no parameters
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>A dataset containing the results of the query</returns>
        public static DataSet GetDataSet(string procedureName)
        {
            return GetDataSet(null, procedureName, null);
        }

        /// <summary>
        /// Gets a Microsoft dataset by calling a stored proc with the parameters defined
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>A dataset containing the results of the query</returns>
        public static DataSet GetDataSet(string procedureName, Collection<DatabaseParameter> parameters)
        {
            return GetDataSet(null, procedureName, parameters);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets a Microsoft dataset by calling a stored proc with no parameters against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>A dataset containing the results of the query</returns>
        public static DataSet GetDataSet(string databaseName, string procedureName)
        {
            return GetDataSet(databaseName, procedureName, null);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets a Microsoft dataset by calling a stored proc with the parameters defined against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>A dataset containing the results of the query</returns>
        public static DataSet GetDataSet(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            DataSet dataSet = null;
            Database database = null;
            // A null or empty name uses the default database from Enterprise Library
            // configuration.
            if (databaseName != null && databaseName.Length > 0)
            {
                database = DatabaseFactory.CreateDatabase(databaseName);
            }
            else
            {
                database = DatabaseFactory.CreateDatabase();
            }
            // Only the command is disposed here. ExecuteDataSet has already filled the DataSet, so
            // the connection is not needed afterward.
            using (DbCommand dbCommand = prepareCommand(ref database, procedureName, parameters))
            {
                dataSet = database.ExecuteDataSet(dbCommand);
            }

            return dataSet;
        }

        #endregion

        #region Public Xml Methods

        /// <summary>
        /// Gets an XmlDocument from the database by calling a stored proc with no parameters
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An XmlDocument containing the results of the query</returns>
        public static XmlDocument GetXmlDocument(string procedureName)
        {
            return GetXmlDocument(null, procedureName, null);
        }

        /// <summary>
        /// Gets an XmlDocument from the database by calling a stored proc with the parameters defined
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>An XmlDocument containing the results of the query</returns>
        public static XmlDocument GetXmlDocument(string procedureName, Collection<DatabaseParameter> parameters)
        {
            return GetXmlDocument(null, procedureName, parameters);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets an XmlDocument from the database by calling a stored proc with no parameters against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An XmlDocument containing the results of the query</returns>
        public static XmlDocument GetXmlDocument(string databaseName, string procedureName)
        {
            return GetXmlDocument(databaseName, procedureName, null);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets an XmlDocument from the database by calling a stored proc with the parameters defined against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure.</param>
        /// <returns>An XmlDocument containing the results of the query</returns>
        public static XmlDocument GetXmlDocument(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            // When the procedure returns no rows, the caller gets an empty XmlDocument with no
            // root, not null.
            XmlDocument xmlDocument = new XmlDocument();
            string xmlString = GetXmlString(databaseName, procedureName, parameters);
            if (!string.IsNullOrEmpty(xmlString))
            {
                xmlDocument.LoadXml(xmlString);
            }

            return xmlDocument;
        }

        /// <summary>
        /// Gets an Xml string from the database by calling a stored proc with no parameters
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An xml formatted string</returns>
        public static string GetXmlString(string procedureName)
        {
            return GetXmlString(null, procedureName, null);
        }

        /// <summary>
        /// Gets an Xml string from the database by calling a stored proc with the parameters defined
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>An xml formatted string</returns>
        public static string GetXmlString(string procedureName, Collection<DatabaseParameter> parameters)
        {
            return GetXmlString(null, procedureName, parameters);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets an Xml string from the database by calling a stored proc with no parameters against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An xml formatted string</returns>
        public static string GetXmlString(string databaseName, string procedureName)
        {
            return GetXmlString(databaseName, procedureName, null);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets an Xml string from the database by calling a stored proc with the parameters defined against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>An xml formatted string</returns>
        public static string GetXmlString(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            // Concatenates column 0 of every row. This lets XML that the server splits across
            // several rows be rebuilt, for example "<a>" + "</a>" into "<a></a>".
            StringBuilder xmlString = new StringBuilder();
            // Disposing the reader releases the connection it holds.
            using (IDataReader dataReader = GetDataReader(databaseName, procedureName, parameters))
            {
                if (dataReader != null && !dataReader.IsClosed)
                {
                    while (dataReader.Read())
                    {
                        xmlString.Append(dataReader[0].ToString());
                    }
                    dataReader.Close();
                }
            }

            return xmlString.ToString();
        }
        #endregion

        #region Public DataReader Methods

        /// <summary>
        /// Gets a DataReader from the database by calling a stored proc with no parameters
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An IDataReader containing the results of the query</returns>
        public static IDataReader GetDataReader(string procedureName)
        {
            // Passes string.Empty where others pass null. Both select the default database through
            // the IsNullOrEmpty check.
            return GetDataReader(string.Empty, procedureName, null);
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets a DataReader from the database by calling a stored proc with no parameters against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <returns>An IDataReader containing the results of the query</returns>
        public static IDataReader GetDataReader(string databaseName, string procedureName)
        {
            return GetDataReader(databaseName, procedureName, null);
        }

        /// <summary>
        /// Gets a DataReader from the database by calling a stored proc with the parameters defined
        /// </summary>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns>An IDataReader containing the results of the query</returns>
        public static IDataReader GetDataReader(string procedureName, Collection<DatabaseParameter> parameters)
        {
            IDataReader dataReader = null;
            Database database = DatabaseFactory.CreateDatabase();
            using (DbCommand dbCommand = prepareCommand(ref database, procedureName, parameters))
            {
                // The reader still holds its connection after the command is disposed. The caller
                // must dispose the reader to release it.
                dataReader = database.ExecuteReader(dbCommand);
            }

            return dataReader;
        }

        /// <summary>
        /// Designed to run a query against an alternate database on the same server.
        /// Gets a DataReader from the database by calling a stored proc with the parameters defined against a database specified by name
        /// </summary>
        /// <param name="databaseName">the name of the database to query</param>
        /// <param name="procedureName">the name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure.</param>
        /// <returns>An IDataReader containing the results of the query</returns>
        public static IDataReader GetDataReader(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            Database database = null;
            if (!string.IsNullOrEmpty(databaseName))
            {
                database = DatabaseFactory.CreateDatabase(databaseName);
            }
            else
            {
                database = DatabaseFactory.CreateDatabase();
            }

            IDataReader dataReader = null;
            using (DbCommand dbCommand = prepareCommand(ref database, procedureName, parameters))
            {
                dataReader = database.ExecuteReader(dbCommand);
            }

            return dataReader;
        }

        #endregion

        #region Public ExecuteScalar Methods

        /// <summary>
        /// Executes a stored procedure against the database and returns a scalar result.
        /// </summary>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <returns></returns>
        public static object ExecuteScalar(string procedureName)
        {
            return ExecuteScalar(string.Empty, procedureName, null);
        }

        /// <summary>
        /// Executes a stored procedure against the database and returns a scalar result.
        /// </summary>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns></returns>
        public static object ExecuteScalar(string procedureName, Collection<DatabaseParameter> parameters)
        {
            return ExecuteScalar(string.Empty, procedureName, parameters);
        }

        /// <summary>
        /// Executes a stored procedure against the database and returns a scalar result.
        /// </summary>
        /// <param name="databaseName">The name of the database to query</param>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns></returns>
        public static object ExecuteScalar(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            object returnScalar = null;
            Database database = null;
            if (databaseName != null && databaseName.Length > 0)
            {
                database = DatabaseFactory.CreateDatabase(databaseName);
            }
            else
            {
                database = DatabaseFactory.CreateDatabase();
            }
            using (DbCommand dbCommand = prepareCommand(ref database, procedureName, parameters))
            {
                returnScalar = database.ExecuteScalar(dbCommand);
                // Copies output, input-output and return values back into the caller's objects.
                // This relies on dbCommand.Parameters having the same order and count as
                // parameters, which prepareCommand keeps by adding them in sequence.
                if (parameters != null) //We have parameters, and they might be out/inout parameters
                {
                    for (int i = 0; i < parameters.Count; i++)
                    {
                        if (parameters[i].Direction == ParameterDirection.Output || parameters[i].Direction == ParameterDirection.InputOutput || parameters[i].Direction == ParameterDirection.ReturnValue)
                        {
                            parameters[i].Value = dbCommand.Parameters[i].Value;
                        }
                    }
                }
            }


            return returnScalar;
        }

        #endregion

        #region Public Execute Methods

        /// <summary>
        /// Executes a stored procedure against the database and returns the number of rows affected.
        /// </summary>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <returns></returns>
        public static int ExecuteNonQuery(string procedureName)
        {
            return ExecuteNonQuery(string.Empty, procedureName, null);
        }

        /// <summary>
        /// Executes a stored procedure against the database and returns the number of rows affected.
        /// </summary>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns></returns>
        public static int ExecuteNonQuery(string procedureName, Collection<DatabaseParameter> parameters)
        {
            return ExecuteNonQuery(null, procedureName, parameters);
        }

        /// <summary>
        /// Executes a stored procedure against the database and returns the number of rows affected.
        /// </summary>
        /// <param name="databaseName">The name of the database to query</param>
        /// <param name="procedureName">The name of the stored procedure to call</param>
        /// <param name="parameters">the parameters to be passed to the stored procedure</param>
        /// <returns></returns>
        public static int ExecuteNonQuery(string databaseName, string procedureName, Collection<DatabaseParameter> parameters)
        {
            // Stays -1 only if ExecuteNonQuery throws, and in that case the method does not return
            // anyway.
            int rowsAffected = -1;
            Database database = null;
            if (!string.IsNullOrEmpty(databaseName))
            {
                database = DatabaseFactory.CreateDatabase(databaseName);
            }
            else
            {
                database = DatabaseFactory.CreateDatabase();
            }
            using (DbCommand dbCommand = prepareCommand(ref database, procedureName, parameters))
            {
                rowsAffected = database.ExecuteNonQuery(dbCommand);

                // Output values are read by position, so the copy-back requires the parameter
                // order built in prepareCommand.
                if (parameters != null) //We have parameters, and they might be out/inout parameters
                {
                    for (int i = 0; i < parameters.Count; i++)
                    {
                        if (parameters[i].Direction == ParameterDirection.Output || parameters[i].Direction == ParameterDirection.InputOutput || parameters[i].Direction == ParameterDirection.ReturnValue)
                        {
                            parameters[i].Value = dbCommand.Parameters[i].Value;
                        }
                    }
                }
            }
            return rowsAffected;
        }

        #endregion

        #region Private Methods
        private static DbCommand prepareCommand(ref Database database, string procedureName, Collection<DatabaseParameter> parameters)
        {
            DbCommand cmd = database.GetStoredProcCommand(procedureName);
            // The "CmdTimeout" app setting overrides the 90-second default, in seconds.
            object timeout = ConfigurationManager.AppSettings.Get("CmdTimeout");
            int commandTimeout = 90;
            int configuredTimeout;
            if (timeout != null && int.TryParse((string)timeout, out configuredTimeout))
            {
                commandTimeout = configuredTimeout;
            }
            cmd.CommandTimeout = commandTimeout;
            if (parameters != null)
            {
                foreach (DatabaseParameter parameter in parameters)
                {
                    // Any direction other than Input takes the full AddParameter path so that
                    // Length is set. Output strings need a size, and Length defaults to 0.
                    if (parameter.Direction == ParameterDirection.Input)
                    {
                        database.AddInParameter(cmd, parameter.Name, parameter.Type, parameter.Value);
                    }
                    else //Output
                    {
                        // The arguments after Direction are nullable true, precision 0, scale 0,
                        // no source column, and DataRowVersion.Current.
                        database.AddParameter(cmd, parameter.Name, parameter.Type, parameter.Length, parameter.Direction, true, 0, 0, string.Empty, DataRowVersion.Current, parameter.Value);
                    }
                }
            }
            return cmd;
        }
        #endregion
    }
}

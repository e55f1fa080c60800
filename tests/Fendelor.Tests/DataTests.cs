/*
 * Runs the stored-procedure helpers of DatabaseConnection against a live database named by the
 * Test connection string. Each test recreates double_it, which sets its OUT parameter to twice its
 * input and returns one row holding an XML fragment and the input. With one known input, the data
 * set, XML string, scalar, output-parameter and reader paths can all be compared.
 */
using System;
using System.Collections.ObjectModel;
using System.Configuration;
using System.Data;
using Fendelor.Data;
using MySqlConnector;
using Xunit;

namespace Fendelor.Tests
{
    /// <summary>Runs against the MariaDB server that .ci/run starts (database fendelor_test).</summary>
    public class DataTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so the drop and create run before every test
        /// and the procedure definition is always the one below.
        /// </summary>
        public DataTests()
        {
            using (MySqlConnection connection = new MySqlConnection(ConfigurationManager.ConnectionStrings["Test"].ConnectionString))
            {
                connection.Open();
                new MySqlCommand("DROP PROCEDURE IF EXISTS double_it", connection).ExecuteNonQuery();
                new MySqlCommand("CREATE PROCEDURE double_it(IN p_value INT, OUT p_result INT) " +
                    "BEGIN SET p_result = p_value * 2; SELECT CONCAT('<r>', p_value, '</r>') AS x, p_value AS v; END", connection).ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds a fresh collection on each call, so no call sees a value written back into a
        /// collection by an earlier one.
        /// </summary>
        static Collection<DatabaseParameter> Parameters()
        {
            return new Collection<DatabaseParameter>
            {
                new DatabaseParameter("p_value", 21, DbType.Int32),
                new DatabaseParameter("p_result", null, DbType.Int32, ParameterDirection.Output)
            };
        }

        [Fact]
        public void StoredProceduresRunWithInAndOutParameters()
        {
            Collection<DatabaseParameter> parameters = Parameters();
            DataSet dataSet = DatabaseConnection.GetDataSet("double_it", parameters);
            Assert.Equal(21, Convert.ToInt32(dataSet.Tables[0].Rows[0]["v"]));

            // Both read the first column of the first row, the x fragment; GetXmlString names the
            // connection explicitly.
            Assert.Equal("<r>21</r>", DatabaseConnection.GetXmlString("Test", "double_it", Parameters()));
            Assert.Equal("<r>21</r>", DatabaseConnection.ExecuteScalar("double_it", Parameters()));

            parameters = Parameters();
            DatabaseConnection.ExecuteNonQuery("double_it", parameters);
            // The OUT value is written back into the caller's parameter object: 21 * 2 = 42.
            Assert.Equal(42, Convert.ToInt32(parameters[1].Value));

            using (IDataReader reader = DatabaseConnection.GetDataReader("double_it", Parameters()))
            {
                Assert.True(reader.Read());
                Assert.Equal("<r>21</r>", reader["x"]);
            }
        }

        [Fact]
        public void AnUnknownConnectionNameIsRefused()
        {
            // Here the first string is a connection name with no entry in the configuration.
            Assert.Throws<ConfigurationErrorsException>(() => DatabaseConnection.GetDataSet("Missing", "double_it"));
        }
    }
}

using System;
using System.Data;

namespace Fendelor.Data
{
    /// <summary>
    /// Class to define parameters to be passed to databse stored procs
    /// </summary>
    public class DatabaseParameter
    {
        #region Constructor(s)

        /// <summary>
        /// Default Constructor
        /// </summary>
        public DatabaseParameter()
        {
            // Value stays null and Length 0. A parameter built this way sends a null input value.
            this.Direction = ParameterDirection.Input;
            this.Name = string.Empty;
            this.Type = DbType.String;
        }

        /// <summary>
        /// Constructor
        /// Used for Input parameters
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="type"></param>
        public DatabaseParameter(string name, object value, DbType type)
        {
            // Length stays 0, which is fine only while Direction is Input. prepareCommand ignores
            // Length for input parameters.
            this.Direction = ParameterDirection.Input;
            this.Name = name;
            this.Value = value;
            this.Type = type;
        }

        /// <summary>
        /// Constructor
        /// Used for Input parameters
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="type"></param>
        /// <param name="direction"></param>
        public DatabaseParameter(string name, object value, DbType type, ParameterDirection direction)
            : this(name, value, type)
        {
            // Any direction other than Input makes prepareCommand pass Length, which is still 0
            // here. Output string parameters therefore need the overload that takes a length.
            this.Direction = direction;
        }
        /// <summary>
        /// Constructor
        /// Used for Input parameters
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        /// <param name="length"></param>
        /// <param name="type"></param>
        /// <param name="direction"></param>
        public DatabaseParameter(string name, object value, int length, DbType type, ParameterDirection direction)
            : this(name, value, type, direction)
        {
            // Size of the parameter as passed to AddParameter. It matters for output and
            // input-output parameters of variable-length types.
            this.Length = length;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets or sets the parameter name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the direction of the parameter.
        /// </summary>
        public ParameterDirection Direction { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="DbType"/> of the parameter.
        /// </summary>
        public DbType Type { get; set; }

        /// <summary>
        /// Gets or sets the value of the parameter.
        /// </summary>
        public object Value { get; set; }

        /// <summary>
        /// Gets or sets the the length of the parameter.
        /// </summary>
        public int Length { get; set; }

        #endregion
    }
}

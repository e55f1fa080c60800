/*
 * Sets a named install variable in Context.VariableManager from one of three sources chosen by the
 * type parameter: a literal value, the service account password, or a string looked up in a
 * configuration database. Variables are stored under the lower-cased name. Start never calls
 * base.Start(), so the command's work ends once the variable is set or skipped.
 */
using System;
using System.Text;
using System.Data.SqlClient;
using Fendelor.InstallManager.InstallTool.Utility;

namespace Fendelor.InstallManager.InstallTool.ScriptCommands
{
    /// <summary>
	/// <code>
    /// <var 
    ///     [name="" /]
    ///     [type=:serviceaccountpassword : configstring : static] // static is the default
    ///     [varvalue="" /] // for type=static or type blank
    ///     [domain="" /] // for type=configstring
    ///     [application="" /] // for type=configstring
    ///     [item="" /] // for type=configstring
	/// /></code>
	/// </summary>
	public class Var : ScriptCommandBase, IScriptCommand
	{
        /// <summary>
		/// the value of the variable you are going to set
		/// </summary>
		private string VarValue
		{
			get
			{
				return GetParam("varvalue");
			} // get...
		} // VarValue...

        private string Type
        {
            get
            {
                return GetParam("type");
            } // get...
        } // Type...

        #region Config String Pre
        private string Domain
        {
            get
            {
                return GetParam("domain");
            } // get...
        } // Domain...

        private string Application
        {
            get
            {
                return GetParam("application");
            } // get...
        } // Application...

        protected string Item
        {
            get
            {
                return GetParam("item");
            } // get...
        } // Item...
        #endregion //Config String

        /// <summary>
        /// Initializes a new instance of the <see cref="Var"/> class.
        /// </summary>
        /// <param name="injectorXML">The injector XML.</param>
        /// <param name="context">Install Context</param>
		public Var( string injectorXML, InstallToolContext context)
            : base(context)
		{
			_installtype = eInstallType.Var;
            ParseXML(injectorXML);
		} // Var...
        /// <summary>
        /// Call to launch the object
        /// </summary>
		public override void Start()
		{
			// The name is checked before the type, so a missing name fails even when the type is
			// unknown.
			InstallUtility.ValidateParameter(_name, "name", LineNumber );
            // An empty type counts as static. Any unknown type throws rather than falling back.
            switch (Type.ToLower())
            {
                case "":
                case "static":
                    GetStaticLookup();
                    break;
                case "serviceaccountpassword":
                    GetServiceAccountPassword();
                    break;
                case "configstring":
                    GetConfigString();
                    break;
                default:
                    throw new Exception(ErrorString("Unknown variable set type " + Type));
            }
		} // Start...

        private void GetConfigString()
        {
            InstallUtility.ValidateParameter(Domain, "domain", LineNumber);
            InstallUtility.ValidateParameter(Application, "application", LineNumber);
            InstallUtility.ValidateParameter(Item, "item", LineNumber);
            // The connection string itself comes from the variable LM_UPCCommonConnString, so that
            // variable must be set before this command runs.
            using (SqlConnection cnn = new SqlConnection(Context.VariableManager.GetVariableValue("LM_UPCCommonConnString")))
            {
                cnn.Open();
                if (cnn.State != System.Data.ConnectionState.Open)
                    throw new Exception(ErrorString("Connection state not open: " + cnn.State.ToString()));

                // The stored procedure gets domain, application and item as named parameters, and
                // only the StringValue column of its first row is read. Extra rows are ignored,
                // and no rows throws.
                using (SqlDataReader reader = new SqlCommand("dbo.spConfig_GetString", cnn)
                {
                    Parameters = { new SqlParameter("DomainName", Domain), new SqlParameter("ApplicationName", Application), new SqlParameter("ItemName", Item) },
                    CommandType = System.Data.CommandType.StoredProcedure
                }.ExecuteReader())
                {
                    if (reader.Read())
                        Context.VariableManager.SetVariable(Name.ToLower(), reader["StringValue"].ToString());
                    else
                        throw new Exception(ErrorString("No rows returned"));
                }
            }
        }

        private bool GetServiceAccountPassword()
        {
            // A null password leaves the variable unset without error, and Start ignores the
            // returned flag.
            string password = InstallUtility.GetServiceAccountPassword(false);

            if (password != null)
            {
                Context.VariableManager.SetVariable(Name.ToLower(), password);
                return true;
            } // if...
            return false;
        } // GetServiceAccountPassword...

        private void GetStaticLookup()
        {
            // varvalue is validated even when the variable already exists.
            InstallUtility.ValidateParameter(this.VarValue, "varvalue", LineNumber);
            // An existing variable is kept, so a static var only supplies a default and never
            // overwrites it.
            if (!Context.VariableManager.ContainsVariable(Name))
                Context.VariableManager.SetVariable(Name.ToLower(), VarValue);
        }
	} // Var...
}

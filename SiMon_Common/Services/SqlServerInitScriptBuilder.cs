/*
 * Produces a SQL Server setup script once the admin login and password have been set through the
 * chainable setters. CreateInitScript writes a guarded login creation with sysadmin rights and
 * creates the simonc, simonh and simond databases. It returns either the script text or an error.
 */
using System.Text;

using SiMon_Common.Extensions;
using SiMon_Common.ReturnValues;

namespace SiMon_Common.Services;

public class SqlServerInitScriptBuilder
{
	private const string _MasterDatabase = "master";
	private const string _ConfigDatabase = "simonc";
	private const string _HistoryDatabase = "simonh";
	private const string _DataDatabase = "simond";

	private readonly StringBuilder _Builder = new StringBuilder();

	private string _AdminUsername = "";
	private string _AdminPassword = "";



	public SqlServerInitScriptBuilder SetAdminUser(string username)
	{
		_AdminUsername = username;
		return this;
	}


	public SqlServerInitScriptBuilder SetAdminPassword(string password)
	{
		_AdminPassword = password;
		return this;
	}
	


	public ScriptBuilderResult CreateInitScript()
	{
		var builder = _Builder;
		// The builder field is reused, so clearing it stops a second call from appending to the
		// previous script.
		builder.Clear();

		var adminUsername = _AdminUsername;
		var adminPassword = _AdminPassword;
		if (string.IsNullOrWhiteSpace(adminUsername)) return new ErrorData("Set admin username").AsError();
		if (string.IsNullOrWhiteSpace(adminPassword)) return new ErrorData("Set admin password").AsError();


		builder.UseDB(_MasterDatabase);

		builder.CreateSystemUser(adminUsername, adminPassword);


		// Configuration database
		builder.CreateDatabase(_ConfigDatabase);

		// CreateDatabase leaves the script inside the new database, so each creation is followed
		// by a switch back to master.
		builder.UseDB(_MasterDatabase);


		// History database
		builder.CreateDatabase(_HistoryDatabase);

		builder.UseDB(_MasterDatabase);


		// Data database
		builder.CreateDatabase(_DataDatabase);

		builder.UseDB(_MasterDatabase);


		return builder.ToString().AsSuccess();
	}
}


[OneOf.GenerateOneOf]
public partial class ScriptBuilderResult
	: OneOf.OneOfBase<OneOf.Types.Success<string>, OneOf.Types.Error<ErrorData>>;

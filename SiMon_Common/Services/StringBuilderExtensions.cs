/*
 * Appends T-SQL fragments to a StringBuilder and returns the same builder for chaining. Every
 * creation is guarded by IF NOT EXISTS, so the script can be run more than once, and each group
 * ends with a GO batch separator.
 */
using System.Text;


namespace SiMon_Common.Services;

internal static class StringBuilderExtensions
{
	internal static StringBuilder CreateSystemUser(this StringBuilder builder, string username, string password)
	{
		builder.Append($"IF NOT EXISTS (SELECT * FROM sys.sql_logins WHERE name = '{EscapeLiteral(username)}')").AppendLine();
		builder.AppendLine("BEGIN");
		// CHECK_POLICY = OFF exempts the password from the Windows password policy. The name goes
		// in brackets and the password in quotes, both escaped.
		builder.Append($"CREATE LOGIN [{EscapeIdentifier(username)}] WITH PASSWORD = '{EscapeLiteral(password)}', CHECK_POLICY = OFF;").AppendLine();
		builder.Append($"ALTER SERVER ROLE [sysadmin] ADD MEMBER [{EscapeIdentifier(username)}];").AppendLine();
		builder.AppendLine("END");
		builder.EndBatch();
		return builder;
	}

	internal static StringBuilder CreateDatabase(this StringBuilder builder, string database)
	{
		builder.Append($"IF NOT EXISTS (SELECT * FROM sys.databases WHERE name = '{EscapeLiteral(database)}')").AppendLine();
		builder.AppendLine("BEGIN");
		builder.Append($"CREATE DATABASE [{EscapeIdentifier(database)}];").AppendLine();
		builder.AppendLine("END");
		builder.EndBatch();

		builder.UseDB(database);
		return builder;
	}

	internal static StringBuilder UseDB(this StringBuilder builder, string db)
	{
		builder.Append($"USE [{EscapeIdentifier(db)}];").AppendLine();
		builder.EndBatch();
		return builder;
	}

	internal static StringBuilder EndBatch(this StringBuilder builder)
	{
		builder.AppendLine("GO");
		builder.AppendLine();
		return builder;
	}

	private static string? EscapeLiteral(string? value)
	{
		// Doubling quotes keeps the text inside a string literal, so "o'brien" becomes 'o''brien'.
		// EscapeIdentifier does the same for brackets, turning "a]b" into [a]]b].
		return value?.Replace("'", "''");
	}

	private static string? EscapeIdentifier(string? value)
	{
		return value?.Replace("]", "]]");
	}
}

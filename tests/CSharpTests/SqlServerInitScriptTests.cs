/*
 * Builds SQL Server init scripts through SqlServerInitScriptBuilder and checks their exact text.
 * The tests cover the opening login block run from master, each CREATE DATABASE placed after
 * CREATE LOGIN and followed by USE of that database and then a return to master, escaping of
 * quotes and brackets, and the error messages for a missing or blank user or password.
 */
using System;
using SiMon_Common.Services;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// SiMon_Common's SqlServerInitScriptBuilder: the script that makes the SiMon login and its three databases in a new
    /// SQL Server container.
    /// </summary>
    public class SqlServerInitScriptTests
    {
        private static string Script(string user, string password)
        {
            // The result holds either a script (T0) or an error (T1); on error the assertion
            // message shows the builder's text.
            var result = new SqlServerInitScriptBuilder().SetAdminUser(user).SetAdminPassword(password).CreateInitScript();
            Assert.True(result.TryPickT0(out var script, out var error), error.Value?.Message);
            return script.Value;
        }

        [Fact]
        public void ScriptMakesTheLoginThenTheThreeDatabasesFromMaster()
        {
            string script = Script("simon", "Secret1");
            var nl = Environment.NewLine;

            Assert.StartsWith($"USE [master];{nl}GO{nl}{nl}IF NOT EXISTS (SELECT * FROM sys.sql_logins WHERE name = 'simon'){nl}BEGIN{nl}" +
                              $"CREATE LOGIN [simon] WITH PASSWORD = 'Secret1', CHECK_POLICY = OFF;{nl}" +
                              $"ALTER SERVER ROLE [sysadmin] ADD MEMBER [simon];{nl}END{nl}GO", script);
            // Ordinal IndexOf gives -1 for a missing database, which fails the create > login
            // check.
            int login = script.IndexOf("CREATE LOGIN", StringComparison.Ordinal);
            foreach (var database in new[] { "simonc", "simonh", "simond" })
            {
                int create = script.IndexOf($"CREATE DATABASE [{database}];", StringComparison.Ordinal);
                Assert.True(create > login, database);
                Assert.Contains($"USE [{database}];{nl}GO{nl}{nl}USE [master];", script.Substring(create));
            }
            Assert.EndsWith($"USE [master];{nl}GO{nl}{nl}", script);
        }

        [Fact]
        public void QuotesStayInsideTheirStringsAndBlankValuesAreRefused()
        {
            // Inside string literals a single quote is doubled. Inside a bracketed name only ] is
            // doubled, so o'ne]x becomes [o'ne]]x].
            string script = Script("o'ne]x", "pa'ss");
            Assert.Contains("WHERE name = 'o''ne]x'", script);
            Assert.Contains("CREATE LOGIN [o'ne]]x] WITH PASSWORD = 'pa''ss'", script);

            var noUser = new SqlServerInitScriptBuilder().SetAdminPassword("pw").CreateInitScript();
            Assert.Equal("Set admin username", noUser.AsT1.Value.Message);
            // A password made only of whitespace counts as blank.
            var noPassword = new SqlServerInitScriptBuilder().SetAdminUser("simon").SetAdminPassword(" ").CreateInitScript();
            Assert.Equal("Set admin password", noPassword.AsT1.Value.Message);
        }
    }
}

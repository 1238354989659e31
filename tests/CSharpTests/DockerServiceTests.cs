/*
 * Exercises SiMon_Common's DockerService and MsSqlDockerDatabaseService, once with a real
 * DockerService that finds no engine and otherwise with IDockerService and ILocalStorageService
 * replaced by Fake proxies whose answers each test sets. The offline test checks which union case
 * each call returns. The fake-backed tests check that commands issued before a start never reach
 * Docker, and how stored startup data is matched against listed containers to build host database
 * settings. The last two tests cover the init script written to disk and the Docker parameters
 * built from container data, and neither needs an engine.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;
using SiMon_Common.Services.Docker;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// SiMon_Common's DockerService and MsSqlDockerDatabaseService where no Docker engine runs, as on these machines: what
    /// they do without one, and their logic that needs none.
    /// </summary>
    public class DockerServiceTests
    {
        /// <summary>
        /// The storage answers GetMsSqlDockerContainerStartupData with a new list copied from the
        /// given rows on every call; any other storage method it receives throws
        /// NotImplementedException from Fake.
        /// </summary>
        private static (ILocalStorageService Storage, Fake Fake) StorageWith(params MsSqlDockerContainerStartupData[] stored)
        {
            var (storage, fake) = Fake.Of<ILocalStorageService>();
            fake.On(nameof(ILocalStorageService.GetMsSqlDockerContainerStartupData), _ => Task.FromResult(new List<MsSqlDockerContainerStartupData>(stored)));
            return (storage, fake);
        }

        [Fact]
        public async Task WithoutAnEngineTheServicesAnswerDaemonOffline()
        {
            var docker = new DockerService();
            // With no engine the daemon check is false, and ListContainers gives its second case
            // (IsT1) instead of a container list.
            Assert.False(await docker.CheckDockerDaemonRunning());
            Assert.True((await docker.ListContainers()).IsT1);

            var (storage, _) = StorageWith();
            var database = new MsSqlDockerDatabaseService(docker, storage);
            var data = new DockerMsSqlServerDatabaseContainerBuilder().SetContainerName("devops-mssql").Build();
            // Creating a container without an engine gives the third case (IsT2), and the service
            // leaves ContainerHasBeenStarted false.
            Assert.True((await database.CreateAndStartContainer(data)).IsT2);
            Assert.False(database.ContainerHasBeenStarted);
            Assert.True((await database.GetRunningMsSqlServerContainers()).IsT2);
        }

        [Fact]
        public async Task CommandsNeedAStartedContainer()
        {
            // No handler is set on this fake, so any call on it would throw; the empty Calls list
            // at the end shows the service refused each command before touching Docker.
            var (docker, dockerCalls) = Fake.Of<IDockerService>();
            var (storage, _) = StorageWith();
            var database = new MsSqlDockerDatabaseService(docker, storage);

            Assert.Equal("Container has not been started", (await database.RunInitScript()).AsT1.Value.Message);
            Assert.Equal("Container has not been started", (await database.CheckHealth()).AsT1.Value.Message);
            Assert.True((await database.ContainerIsRunning()).IsT1);
            Assert.Empty(dockerCalls.Calls);
        }

        [Fact]
        public void InitScriptIsWrittenToANewScriptFolder()
        {
            var (storage, _) = StorageWith();
            var database = new MsSqlDockerDatabaseService(new DockerService(), storage);

            // The finally block deletes the returned folder even when the assertion fails, so no
            // test folder is left behind.
            var folder = database.CreateSqlScriptDirectory("simon", "Secret1").AsT0.Value;
            try
            {
                Assert.Contains("CREATE LOGIN [simon] WITH PASSWORD = 'Secret1'", File.ReadAllText(Path.Combine(folder, "init-db.sql")));
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public async Task StoredContainersThatRunGiveTheHostItsDatabaseSettings()
        {
            var (docker, dockerFake) = Fake.Of<IDockerService>();
            // c1 is both stored and listed, c2 is stored but not listed, c3 is listed but not
            // stored, and the row with an empty ContainerID matches nothing, so only c1 comes back
            // below.
            var running = new List<ContainerInfo> { new ContainerInfo { ContainerID = "c1", State = "running" }, new ContainerInfo { ContainerID = "c3" } };
            dockerFake.On(nameof(IDockerService.ListContainers), _ => Task.FromResult<ListContainerResult>(running));
            var (storage, _) = StorageWith(
                new MsSqlDockerContainerStartupData { ContainerID = "c1", ContainerPort = 1434, Username = "simon", Password = "Secret1" },
                new MsSqlDockerContainerStartupData { ContainerID = "c2", ContainerPort = 1435 },
                new MsSqlDockerContainerStartupData { ContainerID = "" });
            var database = new MsSqlDockerDatabaseService(docker, storage);

            var found = (await database.GetRunningMsSqlServerContainers()).AsT0;
            Assert.Equal("c1", Assert.Single(found).Key);

            var settings = (await database.GetDatabaseSettings("c1")).AsT0.Value;
            // For c1 the server is localhost with the stored port 1434, the login is the stored
            // one, and the host database name is the user name with an h appended ("simon" gives
            // "simonh").
            Assert.Equal((enumDBType.MSSQLXPress, "localhost,1434", "simonh", "simon", "Secret1"),
                         (settings.GLOBAL.DBType, settings.GLOBAL.DBServerH, settings.GLOBAL.DBNameH, settings.GLOBAL.DBUserC, settings.GLOBAL.DBPassD));
            // c2 is stored but not among the listed containers, and asking for its settings gives
            // the error case with this message.
            Assert.Equal("Container with id c2 has no stored configuration", (await database.GetDatabaseSettings("c2")).AsT1.Value.Message);
        }

        [Fact]
        public void SqlServerContainerDataKeepsOneBindingPerContainerPort()
        {
            var data = new DockerMsSqlServerDatabaseContainerBuilder()
                .SetSAPassword("Sa1")
                .SetDatabasePort(1434)
                .SetScriptVolume("/tmp/scripts", true)
                .Build();

            // The database port 1434 becomes the host side of the single binding, mapped to 1433
            // inside the container; the SA password is passed under both environment names, and
            // the script folder is mounted at /var/sqlscripts.
            Assert.Equal(new[] { "1434:1433" }, data.GetPortBindingParameters());
            Assert.Equal(new[] { "ACCEPT_EULA=Y", "SA_PASSWORD=Sa1", "MSSQL_SA_PASSWORD=Sa1" }, data.GetEnvironmentParameters());
            Assert.Equal(new[] { "/tmp/scripts:/var/sqlscripts" }, data.GetVolumeParameters());
        }
    }
}

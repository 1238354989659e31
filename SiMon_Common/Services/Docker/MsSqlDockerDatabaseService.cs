/*
 * Runs one SQL Server container through an injected Docker service and stores its startup record
 * in local storage. A caller can set login credentials and write an init script into a fresh temp
 * directory, then either create and start a new container (the image is pulled first) or adopt a
 * stored one with SelectContainerAsDBContainer. ContainerHasBeenStarted and
 * CurrentActiveContainerID hold the state the methods share: most operations return an error until
 * they are set, and Reset clears them. The stored record keeps the credentials and host port,
 * which GetDatabaseSettings turns into ini settings. CleanUp stops and removes the container at
 * shutdown only when creation asked for it.
 */
using Docker.DotNet;
using Docker.DotNet.Models;
using OneOf;
using SiMon_Classes;
using SiMon_Common.Extensions;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.ReturnValues;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace SiMon_Common.Services.Docker;

public class MsSqlDockerDatabaseService : IMsSqlDockerDatabaseService
{

	/// <summary>
	/// Joined with _ImageTag as "name:tag" when the container is created; PullImage passes both to
	/// CreateImage.
	/// </summary>
	private const string _ImageName = "mcr.microsoft.com/mssql/server";
	private const string _ImageTag = "2022-latest";

	private readonly IDockerService _DockerService;
	private readonly ILocalStorageService _LocalStorageService;

	/// <summary>
	/// Set by CreateTemporaryDirectoryForSqlScripts and read by CreateDatabaseInitScript, so the
	/// directory has to be created before the script is written.
	/// </summary>
	private string _TempScriptDirectory = string.Empty;
	private string _CurrentLoginName = string.Empty;
	private string _CurrentPassword = string.Empty;
	/// <summary>
	/// Filled only by StoreContainerInformation from a non-blank SA_PASSWORD variable;
	/// RunInitScript and CheckHealth log in as sa with it.
	/// </summary>
	private string _CurrentSAPassword = string.Empty;
	private string _CurrentHostname = string.Empty;

	/// <summary>
	/// Filled only in CreateAndStartContainer, and only with volume paths that exist on the host at
	/// that moment.
	/// </summary>
	private readonly List<string> _VolumesToRemoveWhenContainerIsRemoved = new();

	public string CurrentActiveContainerID { get; private set; } = string.Empty;
	public string TempDataTransferDirectory { get; private set; } = string.Empty;
	public MsSqlDockerDatabaseService(IDockerService dockerService, ILocalStorageService localStorageService)
	{
		_DockerService = dockerService;
		_LocalStorageService = localStorageService;
	}

	public bool ContainerHasBeenStarted { get; private set; }
	/// <summary>
	/// Read by CleanUp; an adopted container sets it to false, and a newly created one takes
	/// data.RemoveAtShutdown only after a successful start.
	/// </summary>
	public bool RemoveContainerAtShutdown { get; private set; }

	public async Task<DockerResult> PullImage(IProgress<JSONMessage>? progress = null, CancellationToken token = default)
	{
		return await _DockerService.CreateImage(_ImageName, _ImageTag, progress, token);
	}

	public void SetDBUserCredentials(string loginname, string password)
	{
		_CurrentLoginName = loginname;
		_CurrentPassword = password;
	}

	/// <summary>
	/// Uses the credentials from the last SetDBUserCredentials call; if there was none, both are
	/// empty strings. The directory comes first because CreateDatabaseInitScript reads
	/// _TempScriptDirectory.
	/// </summary>
	public CreateScriptDirectoryResult CreateSqlScriptDirectory()
	{
		string loginname = _CurrentLoginName;
		string password = _CurrentPassword;
		var folderResult = CreateTemporaryDirectoryForSqlScripts();
		if (folderResult.TryPickT1(out var error, out var tempDirectory))
			return error;

		var scriptResult = CreateDatabaseInitScript(loginname, password);
		if (scriptResult.TryPickT1(out error, out var _))
			return error;

		return tempDirectory;
	}

	public CreateScriptDirectoryResult CreateSqlScriptDirectory(string loginname, string password)
	{
		// Stored first, so StoreContainerInformation later records the same login the script
		// creates.
		SetDBUserCredentials(loginname, password);

		var folderResult = CreateTemporaryDirectoryForSqlScripts();
		if (folderResult.TryPickT1(out var error, out var tempDirectory))
			return error;

		var scriptResult = CreateDatabaseInitScript(loginname, password);
		if (scriptResult.TryPickT1(out error, out var _))
			return error;

		return tempDirectory;
	}

	/// <summary>
	/// Returns only containers that both appear in Docker's listing and have a stored startup
	/// record, keyed by container ID. For example, stored records A and B with Docker listing B and
	/// C give a result holding only B.
	/// </summary>
	public async Task<RunningContainerResult> GetRunningMsSqlServerContainers()
	{
		var running = await _DockerService.ListContainers();

		// Read before the daemon check, so storage is queried even when Docker is offline.
		var dbContainerData = await _LocalStorageService.GetMsSqlDockerContainerStartupData();

		if (running.TryPickT1(out var daemonOffline, out var containers))
			return daemonOffline;

		if (!running.TryPickT0(out var scanResult, out daemonOffline))
			return ErrorDataExtensions.AsError(new ErrorData("Invalid result for running containers"));

		// ToDictionary throws if the listing holds the same ID twice.
		var scanResultDict = scanResult.ToDictionary(x => x.ContainerID, x => x);

		Dictionary<string, FoundContainerAndData> result = new();

		foreach (var data in dbContainerData)
		{
			string? id = data.ContainerID;
			// Stored records without an ID cannot be matched and are skipped.
			if (string.IsNullOrWhiteSpace(id))
				continue;

			if (scanResultDict.TryGetValue(id, out var runningContainer))
				result[id] = new(runningContainer, data);
		}

		return result;
	}

	/// <summary>
	/// Adopts an existing container: starts it, confirms it with FindContainer, makes it the
	/// tracked container and refreshes its stored LastUpdate. Unlike CreateAndStartContainer, it
	/// does not check whether a container is already tracked.
	/// </summary>
	public async Task<StartContainerResult> SelectContainerAsDBContainer(MsSqlDockerContainerStartupData data, CancellationToken token = default)
	{
		string containerID = data.ContainerID;
		// The start result is not checked, so a container that is already running still passes;
		// the FindContainer call below decides the outcome.
		await _DockerService.StartContainer(containerID, token);

		var foundContainerResult = await _DockerService.FindContainer(containerID);

		// FindContainer cases: T0 found, T1 not found, T2 daemon offline.
		if (foundContainerResult.TryPickT2(out var daemonOffline, out _))
			return daemonOffline;

		if (foundContainerResult.TryPickT1(out _, out _))
			return ErrorDataExtensions.AsError(new ErrorData($"Found no running container with id {containerID}"));

		if (!foundContainerResult.TryPickT0(out var foundContainer, out _))
			return ErrorDataExtensions.AsError(new ErrorData("Invalid result for running container"));

		StartContainerResultData resultData = new()
		{
			ContainerInfo = foundContainer
		};

		// everything seems to work fine, so we don't wont to clean anything up => set fields
		CurrentActiveContainerID = containerID;
		ContainerHasBeenStarted = true;
		RemoveContainerAtShutdown = false;

		await StoreContainerInformation(data);

		return resultData.AsSuccess();
	}

	/// <summary>
	/// Pulls the image, creates a container from data, starts it, confirms it and stores its
	/// record. Any failure after creation removes the container again.
	/// </summary>
	public async Task<StartContainerResult> CreateAndStartContainer(DockerDatabaseContainerData data, CancellationToken token = default)
	{
		// Stays true on every early return or exception, so the finally block tries to stop and
		// remove the container and resets state; only the full success path and the check for an
		// already started container clear it.
		bool reset = true;
		try
		{
			if (ContainerHasBeenStarted)
			{
				reset = false;
				return ErrorDataExtensions.AsError(new ErrorData("Container has already been started. Stop it first or reset the service."));
			}

			//first we pull the sql-server 2022 => if we already have it, it will get skipped
			DockerResult pullResult = await PullImage(token: token);
			// PullImage cases: T0 success, T1 error, T2 daemon offline. Returning here still runs
			// finally with reset true; nothing is tracked yet, so StopAndRemoveContainer only
			// returns an error and Reset clears the state.
			if (pullResult.TryPickT2(out var daemonOffline, out _))
				return daemonOffline;
			if (pullResult.TryPickT1(out var error, out _))
				return error;

			foreach (VolumeData volumeData in data.Volumes.Select(x => x.Value))
			{
				string path = volumeData.Path;
				if (string.IsNullOrWhiteSpace(path) || !Directory.Exists(path))
					continue;
				if (volumeData.RemoveWhenContainerIsRemoved)
					_VolumesToRemoveWhenContainerIsRemoved.Add(path);
			}

			//First argument: name of the image {name}:{tag}
			string dockerImage = $"{_ImageName}:{_ImageTag}";

			var result = await _DockerService.CreateContainer(dockerImage, data);

			if (result.TryPickT2(out daemonOffline, out _))
				return daemonOffline;
			if (result.TryPickT1(out error, out _))
				return error;

			if (!result.TryPickT0(out var response, out _))
				return ErrorDataExtensions.AsError(new ErrorData("Invalid response while trying to start container"));

			string containerID = response.Value.ID;

			// The container is tracked as soon as it is created, so the cleanup in finally can
			// target it even if the start fails.
			CurrentActiveContainerID = containerID;
			ContainerHasBeenStarted = true;
			// A failed start does not return here; FindContainer decides, and a failure there lets
			// finally stop and remove the created container.
			if ((await _DockerService.StartContainer(containerID, token)).IsT0)
			{

				//set the option for removal on not 
				RemoveContainerAtShutdown = data.RemoveAtShutdown;
			}

			var foundContainerResult = await _DockerService.FindContainer(containerID);

			if (foundContainerResult.TryPickT2(out daemonOffline, out _))
				return daemonOffline;

			if (foundContainerResult.TryPickT1(out _, out _))
				return ErrorDataExtensions.AsError(new ErrorData($"Found no running container with id {containerID}"));

			if (!foundContainerResult.TryPickT0(out var foundContainer, out _))
				return ErrorDataExtensions.AsError(new ErrorData("Invalid result for running container"));

			StartContainerResultData resultData = new()
			{
				ContainerInfo = foundContainer

			};

			// Runs before reset is cleared, so an exception from storage still triggers the
			// cleanup in finally.
			await StoreContainerInformation(containerID, data);

			reset = false;
			return resultData.AsSuccess();
		}
		finally
		{
			if (reset)
			{
				// StopAndRemoveContainer runs first, while the container is still tracked.
				await StopAndRemoveContainer(token);
				Reset();
			}
		}
	}

	/// <summary>
	/// Updates the stored record for containerID, or creates one. The login and password come from
	/// SetDBUserCredentials, not from data.
	/// </summary>
	private async Task StoreContainerInformation(string containerID, DockerDatabaseContainerData data)
	{

		MsSqlDockerContainerStartupData? result = await _LocalStorageService.GetMsSqlDockerContainerStartupData(containerID);
		if (result is null)
			result = new() { ContainerID = containerID };

		result.ContainerHostName = data.ContainerHostName;
		result.ContainerName = data.ContainerName;

		// 1433 is the SQL Server port inside the container; without a binding for it, the record
		// keeps its previous ContainerPort, which GetDatabaseSettings reads.
		if (data.PortBindings.TryGetValue(1433, out var portBinding))
		{
			result.ContainerPort = portBinding.HostPort;
		}

		result.Username = _CurrentLoginName;
		result.Password = _CurrentPassword;

		// With no usable SA_PASSWORD, the record stores an empty SA password while
		// _CurrentSAPassword keeps its earlier value.
		string sapassword = string.Empty;
		if (data.EnvironmentVariables.TryGetValue("SA_PASSWORD", out var envVariable)
			&& !string.IsNullOrWhiteSpace(envVariable.Data))
		{
			sapassword = envVariable.Data;
			_CurrentSAPassword = sapassword;
		}

		result.SAPassword = sapassword;

		result.LastUpdate = DateTime.Now;

		await _LocalStorageService.UpdateOrInsertMsSqlDockerContainerStartupData(result);
	}

	/// <summary>
	/// Overload for adopted containers: the record is saved as given, with only LastUpdate
	/// refreshed.
	/// </summary>
	private async Task StoreContainerInformation(MsSqlDockerContainerStartupData data)
	{
		data.LastUpdate = DateTime.Now;
		await _LocalStorageService.UpdateOrInsertMsSqlDockerContainerStartupData(data);
	}

	/// <summary>
	/// Reads the container's output every 500 ms until a timer of waitForSeconds expires, tracing
	/// all output collected so far. Returns true if the loop ends on its own and false if an
	/// exception, including a cancellation thrown by the read, escapes.
	/// </summary>
	private async Task<bool> WaitForContainerToInitialise(MultiplexedStream stream, int waitForSeconds = 10)
	{
		// The timeout is in milliseconds: the default 10 seconds gives 10000.
		using var tokenSource = new CancellationTokenSource(1000 * waitForSeconds);
		try
		{
			var token = tokenSource.Token;

			var memoryStream = new MemoryStream();
			await Task.Run(async () =>
			{
				while (!token.IsCancellationRequested)
				{
					await Task.Delay(500);
					await stream.CopyOutputToAsync(null, memoryStream, null, token);
					// memoryStream is never cleared, so each trace repeats everything read since
					// the start.
					Trace.TraceInformation(Encoding.UTF8.GetString(memoryStream.ToArray()));
				}
			}, token);
			return true;
		}
		catch (Exception ex)
		{
			Trace.TraceError(ex.ToString());
			return false;
		}
	}


	public async Task<ContainerStatusResult> ContainerIsRunning()
	{
		if (!ContainerHasBeenStarted)
			return ErrorDataExtensions.AsError(new ErrorData("Container has not been started"));
		return await _DockerService.ContainerIsRunning(CurrentActiveContainerID);
	}

	/// <summary>
	/// Runs sqlcmd inside the container as sa against master, using init-db.sql, the file name
	/// CreateDatabaseInitScript writes.
	/// </summary>
	public async Task<DockerResult> RunInitScript(CancellationToken token = default)
	{
		if (!ContainerHasBeenStarted)
			return ErrorDataExtensions.AsError(new ErrorData("Container has not been started"));

		string containerID = CurrentActiveContainerID;
		if (string.IsNullOrWhiteSpace(containerID))
			return ErrorDataExtensions.AsError(new ErrorData("Container ID unknown"));

		string servername = _CurrentHostname;
		string saPassword = _CurrentSAPassword;

		CommandBuilder commandBuilder = new();
		commandBuilder.AppendCommand("/opt/mssql-tools18/bin/sqlcmd");
		// Without a hostname, -S is left out and sqlcmd connects to its default local server.
		if (!string.IsNullOrWhiteSpace(servername))
			commandBuilder.AppendProperty("-S", servername);
		commandBuilder.AppendProperty("-U", "sa");
		commandBuilder.AppendProperty("-P", saPassword);
		commandBuilder.AppendProperty("-d", "master");
		commandBuilder.AppendSwitch("-No");
		commandBuilder.AppendProperty("-i", "/var/sqlscripts/init-db.sql");

		string initScriptCommand = commandBuilder.GetCommand();
		Trace.TraceInformation($"Running init script in container {containerID}");

		var runResult = await _DockerService.RunContainerCommand(containerID, initScriptCommand, token);

		// Cases are checked in the order error, daemon offline, success; the command's output is
		// not inspected.
		if (runResult.TryPickT1(out var error, out var daemonOfflineResult))
			return error;

		if (runResult.TryPickT2(out var daemonOffline, out var output))
			return daemonOffline;

		if (!runResult.TryPickT0(out var success, out _))
			return ErrorDataExtensions.AsError(new ErrorData("Invalid result"));

		return default(OneOf.Types.Success);
	}

	/// <summary>
	/// Runs a trivial query in the started container. It succeeds once SQL Server accepts logins, so
	/// callers poll it after the start; any text on stderr counts as not ready yet.
	/// </summary>
	public async Task<DockerResult> CheckHealth(CancellationToken token = default)
	{
		if (!ContainerHasBeenStarted)
			return ErrorDataExtensions.AsError(new ErrorData("Container has not been started"));

		CommandBuilder commandBuilder = new();
		commandBuilder.AppendCommand("/opt/mssql-tools18/bin/sqlcmd");
		commandBuilder.AppendProperty("-U", "sa");
		commandBuilder.AppendProperty("-P", _CurrentSAPassword);
		commandBuilder.AppendSwitch("-No");
		commandBuilder.AppendProperty("-Q", "SELECT 1");

		var runResult = await _DockerService.RunContainerCommand(CurrentActiveContainerID, commandBuilder.GetCommand(), token);
		// Maps the command's output to a plain Success and passes errors and daemon-offline
		// results through.
		return runResult.Match<DockerResult>(_ => new OneOf.Types.Success(), error => error, daemonOffline => daemonOffline);
	}

	/// <summary>
	/// Builds ini settings for a container that is running and has a stored record. All three
	/// databases point at localhost with the stored host port and login, not sa; port 14330, for
	/// example, gives "localhost,14330".
	/// </summary>
	public async Task<DatabaseSettingsResult> GetDatabaseSettings(string containerID)
	{
		var resultRunningContainer = await GetRunningMsSqlServerContainers();

		if (resultRunningContainer.TryPickT2(out var daemonOfflineResult, out var errorResult))
			return daemonOfflineResult;

		if (resultRunningContainer.TryPickT1(out var error, out _))
			return error;

		if (!resultRunningContainer.TryPickT0(out var dict, out _))
			return ErrorDataExtensions.AsError(new ErrorData("Invalid result for container data"));

		if (!dict.TryGetValue(containerID, out var data))
			return ErrorDataExtensions.AsError(new ErrorData($"Container with id {containerID} has no stored configuration"));

		int port = data.StartupData.ContainerPort;
		string username = data.StartupData.Username;
		string password = data.StartupData.Password;

		clsIniOutput iniOutput = new clsIniOutput(new()
		{
			DBType = enumDBType.MSSQLXPress,

			DBNameC = "simonc",
			DBNameH = "simonh",
			DBNameD = "simond",

			DBServerC = $"localhost,{port}",
			DBServerH = $"localhost,{port}",
			DBServerD = $"localhost,{port}",

			DBPassC = password,
			DBPassH = password,
			DBPassD = password,

			DBUserC = username,
			DBUserH = username,
			DBUserD = username
		});
		iniOutput.OriginType = IniFileOrigin.FromSQLSVR;

		return iniOutput.AsSuccess();
	}

	/// <summary>
	/// Stops the tracked container and then always tries to remove it, ignoring the removal result.
	/// The stop result is returned, and state is reset only when the stop succeeds, so after a
	/// failed stop the container stays tracked.
	/// </summary>
	public async Task<DockerResult> StopAndRemoveContainer(CancellationToken token = default)
	{

		if (!ContainerHasBeenStarted)
			return ErrorDataExtensions.AsError(new ErrorData("Container has not been started"));

		// Copied because Reset below empties CurrentActiveContainerID before RemoveContainer runs.
		string activeContainerID = CurrentActiveContainerID;
		if (string.IsNullOrWhiteSpace(activeContainerID))
			return ErrorDataExtensions.AsError(new ErrorData("Container ID unknown"));

		var stopResult = await _DockerService.StopContainer(activeContainerID, token);
		if (stopResult.IsT0)
		{
			Reset();
		}
		await _DockerService.RemoveContainer(activeContainerID, token);

		return stopResult;
	}


	/// <summary>
	/// Creates a folder under the system temp path in docker-init-scripts, named by the current
	/// time down to milliseconds. If that name already exists, the loop builds a new one from a
	/// later time. Exceptions become an error result.
	/// </summary>
	private TempDirectoryResult CreateTemporaryDirectoryForSqlScripts()
	{
		try
		{
			string scriptsTempFolderPath;
			do
			{
				string tempFolderPath = Path.GetTempPath();
				string uniqueFolderName = DateTime.Now.ToString("yyyyMMdd_HHmmssfff");
				scriptsTempFolderPath = Path.Combine(tempFolderPath, "docker-init-scripts", uniqueFolderName);

			} while (Directory.Exists(scriptsTempFolderPath));

			Directory.CreateDirectory(scriptsTempFolderPath);

			_TempScriptDirectory = scriptsTempFolderPath;

			return scriptsTempFolderPath.AsSuccess();
		}
		catch (Exception ex)
		{
			return ex.AsError("Error while trying to create temp folder. Maybe temp folder is full?");
		}
	}

	/// <summary>
	/// Builds the init script for the given login and writes it as init-db.sql into the directory
	/// created earlier; it fails when that directory is not set or missing.
	/// </summary>
	private CreateInitScriptResult CreateDatabaseInitScript(string loginname, string password)
	{
		string scriptPath = _TempScriptDirectory;

		if (string.IsNullOrWhiteSpace(scriptPath) || !Directory.Exists(scriptPath))
			return ErrorDataExtensions.AsError(new ErrorData("Script directory 'scriptPath' does not exist"));

		string filePath = Path.Combine(scriptPath, "init-db.sql");

		SqlServerInitScriptBuilder builder = new();
		var result = builder.SetAdminUser(loginname)
			.SetAdminPassword(password)
			.CreateInitScript();

		if (result.TryPickT1(out var error, out var scriptData))
			return error;

		if (!result.TryPickT0(out var script, out error))
			return ErrorDataExtensions.AsError(new ErrorData("Failed to create init-script"));

		// WriteAllText replaces an existing init-db.sql.
		File.WriteAllText(filePath, script.Value);

		return default(OneOf.Types.Success);
	}

	/// <summary>
	/// Credentials, the script directory, the volume list and RemoveContainerAtShutdown are left as
	/// they are, so a later create reuses the same credentials.
	/// </summary>
	public void Reset()
	{
		ContainerHasBeenStarted = false;
		CurrentActiveContainerID = string.Empty;
		TempDataTransferDirectory = string.Empty;
	}

	public async Task CleanUp()
	{
		//only if the container was started by this tool, there is something to cleanup, otherwise exit
		if (!ContainerHasBeenStarted)
			return;

		//remove container if requested
		if (RemoveContainerAtShutdown)
		{
			//the whole cleanup process should only take a few seconds, so create a new temp token that has a time limit
			//and no existing token
			try
			{
				// The timeout is 5000 ms; a cancellation it raises ends up in the catch below.
				await StopAndRemoveContainer(new CancellationTokenSource(5000).Token);
			}
			catch (Exception)
			{
				//Happens when the above cancellation token runs out and the cancellation exception is thrown
				Trace.TraceError("Failed to shutdown container in time");
			}
		}
	}

}

/*
 * Defines closed result types on OneOfBase, each holding exactly one outcome, such as a value or
 * Success, an Error wrapping ErrorData, DaemonOffline, Cancelled or Invalid, so callers match on
 * the case instead of catching exceptions. The [GenerateOneOf] attribute lets the OneOf source
 * generator complete these partial classes. Listing containers has no error case, only a list or
 * DaemonOffline. Extension methods build Error<ErrorData> from a string, an exception or existing
 * ErrorData, and ToDialogString flattens ErrorData back into one display string.
 */
using Docker.DotNet;
using Docker.DotNet.Models;
using OneOf;
using OneOf.Types;
using SiMon_Classes;
using SiMon_Common.Models;
using Version = System.Version;


namespace SiMon_Common.ReturnValues;

/// <summary>
/// The result type from showing a Password dialog.
/// </summary>
[GenerateOneOf]
public partial class PasswordDialogResult :
    OneOfBase<PasswordInput, Cancelled, Invalid>
{
}

/// <summary>
/// The result type from showing a Color dialog.
/// </summary>
[GenerateOneOf]
public partial class ColorDialogResult :
    OneOfBase<DialogColor, Cancelled, Invalid>
{
}

/// <summary>
/// The result type from attempting to interact with the Docker engine.
/// </summary>
[GenerateOneOf]
public partial class DockerResult : OneOfBase<Success, Error<ErrorData>, DaemonOffline>
{
}

/// <summary>
/// The result type from attempting to interact with the Docker engine, to receive a string.
/// </summary>
[GenerateOneOf]
public partial class DockerCommandResult : OneOfBase<Success<string>, Error<ErrorData>, DaemonOffline>
{
}

/// <summary>
/// The result type from attempting to interact with the Docker engine, to receive a stream.
/// </summary>
[GenerateOneOf]
public partial class DockerAttachResult : OneOfBase<Success<MultiplexedStream>, Error<ErrorData>, DaemonOffline>
{
}

[GenerateOneOf]
public partial class FindContainerResult : OneOfBase<ContainerInfo, Error<ErrorData>, DaemonOffline>
{
}

[GenerateOneOf]
public partial class ListContainerResult : OneOfBase<List<ContainerInfo>, DaemonOffline>
{
}

/// <summary>
/// Container details carried by the find, list and start results; the string properties start as
/// empty strings so unset values are never null.
/// </summary>
public class ContainerInfo
{
    public string ImageName { get; set; } = string.Empty;
    public string ContainerID { get; set; } = string.Empty;

    /// <summary>
    /// Left unset, this holds default(DateTime), which is DateTime.MinValue.
    /// </summary>
    public DateTime Created { get; set; }
    public string State { get; set; } = string.Empty;
    public string Status { get; set; } = string.Empty;
}


[GenerateOneOf]
public partial class CreateScriptDirectoryResult : OneOfBase<Success<string>, Error<ErrorData>> { }

[GenerateOneOf]
public partial class ContainerStatusResult : OneOfBase<bool, Error<ErrorData>, DaemonOffline> { }

[GenerateOneOf]
public partial class DatabaseSettingsResult : OneOfBase<Success<clsIniOutput>, Error<ErrorData>, DaemonOffline> { }

[GenerateOneOf]
public partial class CreateContainerResult : OneOfBase<Success<CreateContainerResponse>, Error<ErrorData>, DaemonOffline> { }

/// <summary>
/// The required modifier makes any object initializer that omits ContainerInfo a compile error, so
/// a successful start always names a container.
/// </summary>
public class StartContainerResultData
{
    public required ContainerInfo ContainerInfo { get; set; }

}

[GenerateOneOf]
public partial class TempDirectoryResult : OneOfBase<Success<string>, Error<ErrorData>> { }

[GenerateOneOf]
public partial class CreateInitScriptResult : OneOfBase<Success, Error<ErrorData>> { }

/// <summary>
/// Pairs a container with its startup data; RunningContainerResult stores these in a dictionary
/// under string keys.
/// </summary>
public record FoundContainerAndData(ContainerInfo RunningContainer, Services.Docker.MsSqlDockerContainerStartupData StartupData);

[GenerateOneOf]
public partial class RunningContainerResult : OneOfBase<Dictionary<string, FoundContainerAndData>, Error<ErrorData>, DaemonOffline> { }

[GenerateOneOf]
public partial class StartContainerResult : OneOfBase<Success<StartContainerResultData>, Error<ErrorData>, DaemonOffline> { }

/// <summary>
/// Represents error information.
/// </summary>
public record ErrorData(string Message, Exception? Exception = null);

public static class ErrorExtensions
{
    /// <summary>
    /// Lets a plain message, optionally with its cause, be returned directly where an
    /// Error&lt;ErrorData&gt; case is expected.
    /// </summary>
    public static Error<ErrorData> AsError(this string message, Exception? exception = null)
        => new(new ErrorData(message, exception));

    /// <summary>
    /// Same ErrorData as the string overload, but starting from a caught exception; the message is
    /// required here.
    /// </summary>
    public static Error<ErrorData> AsError(this Exception exception, string message)
        => new(new ErrorData(message, exception));
}

public static class ErrorDataExtensions
{
    /// <summary>
    /// Wraps ErrorData that already exists without copying or changing its fields.
    /// </summary>
    public static Error<ErrorData> AsError(this ErrorData data)
        => new(data);

    /// <summary>
    /// With fullException true, the exception is rendered by Exception.ToString(), which includes
    /// its type and stack trace; with false, only its Message is used.
    /// </summary>
    public static string ToDialogString(this ErrorData data, bool fullException = true)
    {
        var text = new System.Text.StringBuilder();

        // A whitespace-only message counts as absent, so it is neither written nor followed by a
        // separator.
        var hasText = !string.IsNullOrWhiteSpace(data.Message);
        var hasException = data.Exception != null;

        if (hasText)
        {
            text.Append(data.Message);
        }

        // The separator appears only when both parts exist. For example, message "Start failed"
        // with an exception whose Message is "timeout" and fullException false gives "Start
        // failed: timeout"; with neither part the result is an empty string.
        if (hasText && hasException)
        {
            text.Append(": ");
        }

        if (hasException)
        {
            if (fullException)
            {
                text.Append(data.Exception!.ToString());
            }
            else
            {
                text.Append(data.Exception!.Message);
            }
        }

        return text.ToString();
    }
    
}

/// <summary>
/// Represents an invalid result with a reason.
/// </summary>
public class Invalid
{
    /// <summary>
    /// Shared instance built by the private constructor, for callers that have no specific reason
    /// to give.
    /// </summary>
    public static readonly Invalid Default = new();

    public string Reason { get; }

    /// <summary>
    /// Any string is accepted as the reason; nothing is checked.
    /// </summary>
    public Invalid(string reason)
    {
        Reason = reason;
    }

    private Invalid() => Reason = "No reason specified";
}


/// <summary>
/// Describes one unmet dependency; both versions may be null when they are unknown or do not apply.
/// </summary>
public class MissingDependency
{
    public string PackageName { get; set; }
    public Version? RequiredVersion { get; set; }
    public Version? InstalledVersion { get; set; }

    public string MissingReason { get; set; }
    public Enums.MissingDependencyType MissingDependencyType { get; set; }

    /// <summary>
    /// Only the package name is required; the others default to null versions, an empty reason and
    /// the Package type.
    /// </summary>
    public MissingDependency(string packageName, Version? requiredVersion = null,
        Version? installedVersion = null, string missingReason = "",
        Enums.MissingDependencyType dependencyType = Enums.MissingDependencyType.Package)
    {
        PackageName = packageName;
        RequiredVersion = requiredVersion;
        InstalledVersion = installedVersion;
        MissingReason = missingReason;
        MissingDependencyType = dependencyType;
    }
}

public class NameAndXamlType
{
    public string Name { get; }
    public XamlType XamlType { get; }

    public NameAndXamlType(string name, XamlType xamlType)
    {
        Name = name;
        XamlType = xamlType;
    }
}

using System.Diagnostics;
using System.Text.RegularExpressions;

namespace PelroVan.WPF.Business;

public static partial class TraceHelper
{
	public static void TraceCollection<T>(IEnumerable<T> collectionToTrace, string? header = null, string? separator = null)
	{
		// A null or empty collection traces nothing, not even the header.
		if(collectionToTrace is null || !collectionToTrace.Any())
			return;

		string sep = separator ?? Environment.NewLine;

		if(header is not null)
			Trace.TraceInformation(header);

		// Every element is rendered through its ToString and joined into a single trace entry.
		Trace.TraceInformation(string.Join(sep, collectionToTrace));
	}

	public static void TraceBoolPropertyChange(bool value, [System.Runtime.CompilerServices.CallerMemberName] string caller = "")
	{
		if(string.IsNullOrWhiteSpace(caller))
			return;

		// The match is not anchored and ignores case, so caller "OnIsBusyChanged" yields group 1
		// "IsBusy" and logs "IsBusy is now True"; a caller without an On…Changed part logs
		// nothing.
		if(_PartialOnChangedRegex.Match(caller) is not { Success: true } match)
			return;

		string propertyName = match.Groups[1].Value;
		Trace.TraceInformation($"{propertyName} is now {value}");
	}

	public static void TraceTodo(string message, [System.Runtime.CompilerServices.CallerMemberName] string caller = "")
	{
		Trace.TraceWarning($"TODO was hit: {message} ({caller})");
	}

	[GeneratedRegex("On([\\w]+)Changed", RegexOptions.IgnoreCase, "en-DE")]
	private static partial Regex PartialOnChangedRegex();

	private static readonly Regex _PartialOnChangedRegex = PartialOnChangedRegex();
}

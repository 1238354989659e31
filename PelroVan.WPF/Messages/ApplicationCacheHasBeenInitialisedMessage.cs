using SiMon_Classes;

namespace PelroVan.WPF.Messages
{
	/// <summary>
	/// This message is broadcast when the application cache is initialised.<br />
	/// This enables other independent modules to react on application start, where the cache is initialised.
	/// </summary>
	public record ApplicationCacheHasBeenInitialisedMessage(clsCacheBase Cache) : Interfaces.IMessage
	{ }
}

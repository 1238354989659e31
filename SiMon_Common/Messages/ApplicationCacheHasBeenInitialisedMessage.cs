/*
 * Positional IMessage record whose only data is a clsCacheBase, exposed as Cache.
 */
using SiMon_Classes;

namespace SiMon_Common.Messages;

public record ApplicationCacheHasBeenInitialisedMessage(clsCacheBase Cache) : Interfaces.IMessage;

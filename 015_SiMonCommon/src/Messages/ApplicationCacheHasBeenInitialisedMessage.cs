/*
 * Record handing a clsCacheBase instance to receivers as an IMessage.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace SiMon_Common.Messages;

public record ApplicationCacheHasBeenInitialisedMessage(clsCacheBase Cache) : IMessage;

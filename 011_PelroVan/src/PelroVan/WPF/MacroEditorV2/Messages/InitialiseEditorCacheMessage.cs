using SiMon_Classes;
using SiMon_Common.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;
using System;


namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Message that initialise the editor cache. Used to load the pages and initialising the websockets.
/// The websockets will listen for cache changes.
/// </summary>
/// <param name="siMonCache"></param>
/// <param name="editorItemCache"></param>
/// <param name="socket"></param>
public class InitialiseEditorCacheMessage(clsCacheBase siMonCache, EditorItemCache editorItemCache, ILogger? logger = null, IProgress<clsDateString>? progress = null, Simon_MobileAppWebsocketVBHandler.IWebsocket? socket = null) : IMessage
{
    /// <summary>
    /// Contains all the items stored by SiMon in the Windows appdata.
    /// </summary>
    public clsCacheBase SiMonCache { get; } = siMonCache;

    /// <summary>
    /// A cache object used by the editor to determine how the cachefile should be read.
    /// </summary>
    /// <remarks>
    /// This class includes progress information and tracks which pages have been loaded and their order.
    /// </remarks>
    public EditorItemCache EditorCache { get; } = editorItemCache;

    /// <summary>
    /// An interface that subscribes to various events related to the cache.
    /// </summary>
    public Simon_MobileAppWebsocketVBHandler.IWebsocket? Socket { get; } = socket;

    /// <summary>
    /// Null when no logger was given; handlers must allow for that.
    /// </summary>
    public ILogger? Logger { get; } = logger;

    /// <summary>
    /// Optional progress sink for reporting load steps; null means progress is not reported.
    /// </summary>
    public IProgress<clsDateString>? Progress { get; } = progress;
}

/*
 * Two messages: a request that carries no data, and one that carries an EditorItemCache for its
 * receiver.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public record RequestToOpenCacheAnalysisWindowMessage;

public record OpenCacheAnalysisWindowMessage(EditorItemCache EditorItemCache);

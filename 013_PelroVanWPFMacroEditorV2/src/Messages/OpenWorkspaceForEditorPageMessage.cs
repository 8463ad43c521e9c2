/*
 * Message implementing IMessage that carries an editor page wrapper plus an optional manager,
 * progress reporter and navigation target, each defaulting to null.
 */
using System;
using SiMon_Classes;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public record OpenWorkspaceForEditorPageMessage(
  PelroVan.WPF.MacroEditorV2.Models.EditorPageWrapper EditorPageWrapper,
  PelroVan.WPF.MacroEditorV2.Interfaces.IEditorWorkspaceManager? Manager = null,
  IProgress<clsDateString>? Progress = null,
  PelroVan.WPF.MacroEditorV2.Models.DataItemBase? NavigationTarget = null) : IMessage;

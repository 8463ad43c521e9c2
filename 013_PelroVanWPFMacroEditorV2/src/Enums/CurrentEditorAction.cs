namespace PelroVan.WPF.MacroEditorV2.Enums
{
    /// <summary>
    /// What the user is doing on the workspace right now (set by the mouse handlers, checked before the next action starts)
    /// </summary>
    public enum CurrentEditorAction
    {
        None = 0,
        DragItem,
        DragSelection,
        MultiSelecting,
        MovingItems,
        DefineLine,
        DeleteLine,
        MoveLine,
        EditingLine,
        PerformingEraserMovement,
        WaitingForSecondIOInput,
        WaitingForSecondMouseDown
    }
}

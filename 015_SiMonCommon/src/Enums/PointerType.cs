namespace SiMon_Common.Enums;

/// <summary>
/// The button of a pointer event, in the order of the WPF mouse buttons.
/// </summary>
public enum PointerType
{
    Left,
    Middle,
    Right,
    XButton1,
    XButton2
}

/// <summary>
/// The state of the pointer button, in the order of the WPF button states.
/// </summary>
public enum PointerState
{
    Released,
    Pressed
}

''' <summary>
''' Flags enum, so DesktopViewers Or MobileViewers gives 3, which targets both.
''' </summary>
<Flags()>
Public Enum PushTarget
    None = 0
    DesktopViewers = 1
    MobileViewers = 2
End Enum

' Enumerates the vector icon kinds; UiTheme.SetGlyph assigns one to a SoftButton, and other button
' types ignore it.
Namespace UI
''' <summary>기능 화면에서 선택하는 벡터 아이콘 종류.</summary>
Public Enum UiGlyph
    None
    Home
    People
    Box
    Camera
    Layers
    Calendar
    Document
    Truck
    ReturnItem
    Wallet
    Wrench
    Chart
    Settings
    Search
    Bell
    Help
    Shield
    Plus
    ArrowRight
    Refresh
    Check
    Clock
    Folder
    ExitDoor
End Enum
End Namespace

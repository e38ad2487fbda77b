''' <summary>
''' Lists the frame edges and caption buttons that can be drawn, and a caption button's possible
''' states.
''' </summary>
Public Enum VisualStylePiece
    WindowFrameTop
    WindowFrameLeft
    WindowFrameRight
    WindowFrameBottom
    CloseButton
    MaximizeButton
    RestoreButton
    MinimizeButton
End Enum
Public Enum ButtonVisualState As Byte
    [Normal] = 0
    Hot = 1
    Pressed = 2
    Active = 3
End Enum

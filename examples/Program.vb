''' <summary>
''' Opens a MagnifyWindow with glass over the whole window and a lens that doubles what lies under
''' the mouse.
''' </summary>
Module Program
    <STAThread>
    Sub Main()
        Dim window As New MagnifyWindow With {
            .Title = "MagnifyWindow example",
            .Width = 640,
            .Height = 480,
            .FrameExtension = WindowFrameThickness.Full,
            .ResizeBorderExtension = WindowFrameThickness.Full,
            .CaptionHeight = CaptionHeight.DefaultHeight,
            .TitleBarContent = New TextBlock With {.Text = "Custom title bar content"},
            .Content = New TextBlock With {.Text = "Move the mouse over this text to magnify it.", .FontSize = 24, .Margin = New Thickness(20)}
        }
        AddHandler window.Loaded, Sub() window.MagnifyAmount = 2
        Dim app As New Application
        app.Run(window)
    End Sub
End Module

' Draws one piece of a window's chrome inside a WPF element: the caption bar, one of the frame
' edges, or a caption button. Three dependency properties pick the piece, whether the window is
' active and the button's mouse state. OnRender first has SetBitmapSize and CreateBitmap size a
' cached GDI+ bitmap to the element, then paints into that bitmap, then turns it into a WPF image
' drawn over the whole element. When the user has visual styles turned on, the themed renderer
' draws the piece; otherwise classic 3D borders, system-colour fills and caption buttons are drawn
' instead. Dispose releases the cached bitmap and its Graphics.
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class VisualStyleWindowElement : Inherits Windows.FrameworkElement : Implements IDisposable

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New Container()
    End Sub

#Region "Dependencies"
    ''' <summary>
    ''' All three properties are registered with AffectsRender, so setting any of them invalidates
    ''' the visual and OnRender runs again. Element defaults to the top frame piece.
    ''' </summary>
    Public Shared ElementProperty As Windows.DependencyProperty = _
    Windows.DependencyProperty.Register("Element", _
                   GetType(VisualStylePiece), _
                   GetType(VisualStyleWindowElement), _
                   New Windows.FrameworkPropertyMetadata(VisualStylePiece.WindowFrameTop, Windows.FrameworkPropertyMetadataOptions.AffectsRender))
    ''' <summary>
    ''' Defaults to True, so the active look of a piece is drawn until this is set to False. For
    ''' caption buttons, False selects the disabled or inactive image whatever VisualState holds.
    ''' </summary>
    Public Shared IsActiveProperty As Windows.DependencyProperty = _
Windows.DependencyProperty.Register("IsActive", _
               GetType(Boolean), _
               GetType(VisualStyleWindowElement), _
               New Windows.FrameworkPropertyMetadata(True, Windows.FrameworkPropertyMetadataOptions.AffectsRender))
    ''' <summary>
    ''' Read only for the four caption buttons. With visual styles, Hot and Pressed each get their
    ''' own image. In classic drawing only Pressed differs, and Hot draws like Normal.
    ''' </summary>
    Public Shared VisualStateProperty As Windows.DependencyProperty = _
Windows.DependencyProperty.Register("VisualState", _
               GetType(ButtonVisualState), _
               GetType(VisualStyleWindowElement), _
               New Windows.FrameworkPropertyMetadata(ButtonVisualState.Normal, Windows.FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Element determines what visual style
    ''' element will be drawn
    ''' </summary>
    ''' <value>Enumerated types which represents
    ''' certain property already defined
    ''' in VisualStylePiece enum</value>
    ''' <returns>A VisualStylePiece that determines which
    ''' visual style element to be drawn</returns>
    ''' <remarks>
    ''' We use enum because it's prohibited
    ''' to directly use Windows Forms for portable
    ''' purposes.
    ''' </remarks>
    Property Element() As VisualStylePiece
        Get
            ' GetValue returns the boxed value from the property store, and it is converted to the
            ' enum on return.
            Return GetValue(ElementProperty)
        End Get
        Set(value As VisualStylePiece)
            ' Writing through SetValue rather than a field is what lets AffectsRender schedule a
            ' fresh OnRender.
            SetValue(ElementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' IsActive determines whether the window
    ''' needs to be active.
    ''' </summary>
    ''' <value>Boolean which represents either the
    ''' visual style element should be active or inactive. True
    ''' if active, False otherwise</value>
    ''' <returns>True if active, False otherwise</returns>
    Property IsActive() As Boolean
        Get
            Return GetValue(IsActiveProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' VisualStyle determines visual style 
    ''' of the window
    ''' </summary>
    ''' <value>Enumerated types which represents
    ''' certain property already defined in
    ''' ButtonVisualState enum</value>
    ''' <returns>a ButtonVisualState which represents
    ''' which visual style element</returns>
    Property VisualState() As ButtonVisualState
        Get
            Return GetValue(VisualStateProperty)
        End Get
        Set(value As ButtonVisualState)
            SetValue(VisualStateProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Kept between renders and replaced only by CreateBitmap. This element owns it and frees it in
    ''' CreateBitmap and Dispose.
    ''' </summary>
    Private HeavyBitmap As Bitmap '' We need to draw on bitmap because Bitmap is heavyweight class of Graphics/System.Drawing
    ''' <summary>
    ''' Created from HeavyBitmap and replaced together with it, so drawing always lands on the
    ''' bitmap currently being shown.
    ''' </summary>
    Private HeavyGraphics As Graphics '' We need to draw on bitmap instead of windows form
    ''' <summary>
    ''' The order is fixed: size the buffer, clear it, paint the piece, then copy it into the
    ''' drawing context. Clearing matters because the bitmap is reused, and without it the pixels of
    ''' an earlier state (for example a Hot button) would remain where the new image is transparent.
    ''' </summary>
    Protected Overrides Sub OnRender(drawingContext As Windows.Media.DrawingContext)
        ' A collapsed or sub-pixel element, such as 0 or 0.6 wide, draws nothing at all. This also
        ' keeps CreateBitmap from being asked for a bitmap with no width or height.
        If Me.ActualWidth < 1 Or Me.ActualHeight < 1 Then Return '' Don't draw when width/height is less than 1
        ' Must run before Clear, because it can replace HeavyGraphics with one bound to a new
        ' bitmap.
        SetBitmapSize()
        HeavyGraphics.Clear(Color.Transparent) '' Clear pixels on HeavyGraphics Buffer
        Dim VisualElement As VisualStyleRenderer = Nothing
        ' The themed branch picks one renderer and lets the theme draw. The classic branch below
        ' paints each piece by hand.
        If VisualStyleInformation.IsEnabledByUser Then '' If Visual Style is enabled then draw visual styles
            ' An unmatched value keeps this active caption renderer, so VisualElement is never
            ' Nothing when used.
            VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.Caption.Active)
            ' Frame pieces choose only by IsActive. Buttons also look at VisualState when active,
            ' and show their Disabled image when inactive.
            Select Case Element
                Case VisualStylePiece.WindowFrameTop
                    If IsActive Then
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.Caption.Active)
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.Caption.Inactive)
                    End If
                Case VisualStylePiece.WindowFrameLeft
                    If IsActive Then
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameLeft.Active)
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameLeft.Inactive)
                    End If
                Case VisualStylePiece.WindowFrameRight
                    If IsActive Then
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameRight.Active)
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameRight.Inactive)
                    End If
                Case VisualStylePiece.WindowFrameBottom
                    If IsActive Then
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameBottom.Active)
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.FrameBottom.Inactive)
                    End If
                Case VisualStylePiece.CloseButton
                    If IsActive Then
                        ' Hot and Pressed map to their own theme states, and any other value falls
                        ' back to Normal. The same three-way choice repeats for the maximize,
                        ' restore and minimize buttons.
                        Select Case VisualState
                            Case ButtonVisualState.Hot
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.CloseButton.Hot)
                            Case ButtonVisualState.Pressed
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.CloseButton.Pressed)
                            Case Else
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.CloseButton.Normal)
                        End Select
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.CloseButton.Disabled)
                    End If
                Case VisualStylePiece.MaximizeButton
                    If IsActive Then
                        Select Case VisualState
                            Case ButtonVisualState.Hot
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MaxButton.Hot)
                            Case ButtonVisualState.Pressed
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MaxButton.Pressed)
                            Case Else
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MaxButton.Normal)
                        End Select
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MaxButton.Disabled)
                    End If
                Case VisualStylePiece.RestoreButton
                    If IsActive Then
                        Select Case VisualState
                            Case ButtonVisualState.Hot
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.RestoreButton.Hot)
                            Case ButtonVisualState.Pressed
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.RestoreButton.Pressed)
                            Case Else
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.RestoreButton.Normal)
                        End Select
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.RestoreButton.Disabled)
                    End If
                Case VisualStylePiece.MinimizeButton
                    If IsActive Then
                        Select Case VisualState
                            Case ButtonVisualState.Hot
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MinButton.Hot)
                            Case ButtonVisualState.Pressed
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MinButton.Pressed)
                            Case Else
                                VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MinButton.Normal)
                        End Select
                    Else
                        VisualElement = New VisualStyleRenderer(VisualStyleElement.Window.MinButton.Disabled)
                    End If
            End Select

            '' We draw on Heavy Graphics (not PresentationFramework's DrawingContext
            Using backgroundRegion = VisualElement.GetBackgroundRegion(HeavyGraphics, New Rectangle(0, 0, ActualWidth, ActualHeight))
                ' Clips later drawing to the theme's own outline for this piece, for example
                ' rounded caption corners. Pixels outside that shape keep the transparency left by
                ' Clear. Replace discards any clip set on an earlier render.
                HeavyGraphics.SetClip(backgroundRegion, Drawing2D.CombineMode.Replace)
            End Using
            ' The theme image fills the element rectangle. Doubles are converted to Integer for
            ' Rectangle with banker's rounding, so a width of 99.5 becomes 100 and 98.5 becomes
            ' 98.
            VisualElement.DrawBackground(HeavyGraphics, New Rectangle(0, 0, ActualWidth, ActualHeight))
        Else '' DON'T USE VISUAL STYLES, DRAW with Windows Forms

            ' Classic caption buttons have three looks: Pushed only for Pressed, Inactive when the
            ' window is inactive, and Normal for everything else, including Hot.
            If Element = VisualStylePiece.CloseButton Then
                If IsActive Then
                    If VisualState = ButtonVisualState.Pressed Then
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Close, ButtonState.Pushed)
                    Else
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Close, ButtonState.Normal)
                    End If
                Else
                    ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Close, ButtonState.Inactive)
                End If
            ElseIf Element = VisualStylePiece.MaximizeButton Then
                If IsActive Then
                    If VisualState = ButtonVisualState.Pressed Then
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Maximize, ButtonState.Pushed)
                    Else
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Maximize, ButtonState.Normal)
                    End If
                Else
                    ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Maximize, ButtonState.Inactive)
                End If
            ElseIf Element = VisualStylePiece.RestoreButton Then
                If IsActive Then
                    If VisualState = ButtonVisualState.Pressed Then
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Restore, ButtonState.Pushed)
                    Else
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Restore, ButtonState.Normal)
                    End If
                Else
                    ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Restore, ButtonState.Inactive)
                End If
            ElseIf Element = VisualStylePiece.MinimizeButton Then
                If IsActive Then
                    If VisualState = ButtonVisualState.Pressed Then
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Minimize, ButtonState.Pushed)
                    Else
                        ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Minimize, ButtonState.Normal)
                    End If
                Else
                    ControlPaint.DrawCaptionButton(HeavyGraphics, _
New Rectangle(0, 0, ActualWidth, ActualHeight), CaptionButton.Minimize, ButtonState.Inactive)
                End If
            ElseIf Element = VisualStylePiece.WindowFrameTop Then
                ' The raised border is made 2 pixels taller than the bitmap, so its bottom edge
                ' falls outside and the caption joins the side frames without a line. For 100x30
                ' the border is 0,0,100,32 and the control-coloured fill below is 2,2,96,28,
                ' reaching the bottom edge.
                ControlPaint.DrawBorder3D(HeavyGraphics, New Rectangle(0, 0, ActualWidth, ActualHeight + 2), Border3DStyle.Raised)
                If IsActive Then
                    ' Fills the interior 2 pixels in from the border on the left, top and right,
                    ' so the bevel stays visible there. The gradient is then painted over this
                    ' fill.
                    HeavyGraphics.FillRectangle(SystemBrushes.Control, 2, 2, CInt(ActualWidth) - 4, CInt(ActualHeight) - 2)
                    ' The gradient sits 2 pixels inside the fill: for 100x30 it is 4,4,92,26,
                    ' running left to right (angle 0). A piece 8 pixels wide or 4 high or less
                    ' leaves the brush rectangle no area, so it gets no gradient.
                    If CInt(ActualWidth) > 8 And CInt(ActualHeight) > 4 Then
                        Using gradient As New Drawing2D.LinearGradientBrush( _
     New Rectangle(4, 4, CInt(ActualWidth) - 8, CInt(ActualHeight) - 4), _
     SystemColors.ActiveCaption, _
     SystemColors.GradientActiveCaption, _
     0.0F)
                            HeavyGraphics.FillRectangle(gradient, New Rectangle(4, 4, CInt(ActualWidth) - 8, CInt(ActualHeight) - 4))
                        End Using
                    End If

                Else
                    ' Same layout as the active caption, but the gradient uses the inactive
                    ' caption colours.
                    HeavyGraphics.FillRectangle(SystemBrushes.Control, 2, 2, CInt(ActualWidth) - 4, CInt(ActualHeight) - 2)
                    If CInt(ActualWidth) > 8 And CInt(ActualHeight) > 4 Then
                        Using gradient As New Drawing2D.LinearGradientBrush( _
                    New Rectangle(4, 4, CInt(ActualWidth) - 8, CInt(ActualHeight) - 4), _
                    SystemColors.InactiveCaption, _
                    SystemColors.GradientInactiveCaption, _
                    0.0F)
                            HeavyGraphics.FillRectangle(gradient, New Rectangle(4, 4, CInt(ActualWidth) - 8, CInt(ActualHeight) - 4))
                        End Using
                    End If
                End If
            ElseIf Element = VisualStylePiece.WindowFrameBottom Then
                ' Shifted 2 pixels up so the border's top edge is off the bitmap, leaving the
                ' bottom and side bevels. For 100x8 the border is 0,-2,100,10 and the fill is
                ' 2,0,96,6.
                ControlPaint.DrawBorder3D(HeavyGraphics, New Rectangle(0, -2, ActualWidth, ActualHeight + 2), Border3DStyle.Raised)
                HeavyGraphics.FillRectangle(SystemBrushes.Control, 2, 0, CInt(ActualWidth) - 4, CInt(ActualHeight) - 2)
            ElseIf Element = VisualStylePiece.WindowFrameLeft Then
                ' Extended 2 pixels to the right and 2 beyond the top and bottom, so only the left
                ' bevel shows. The fill then covers everything from x=2 to the right edge at full
                ' height.
                ControlPaint.DrawBorder3D(HeavyGraphics, New Rectangle(0, -2, ActualWidth + 2, ActualHeight + 4), Border3DStyle.Raised)
                HeavyGraphics.FillRectangle(SystemBrushes.Control, 2, 0, CInt(ActualWidth) - 2, CInt(ActualHeight))
            ElseIf Element = VisualStylePiece.WindowFrameRight Then
                ' Mirror of the left piece: shifted 2 pixels left so only the right bevel shows,
                ' with the fill running from x=0 to 2 pixels short of the right edge.
                ControlPaint.DrawBorder3D(HeavyGraphics, New Rectangle(-2, -2, ActualWidth + 2, ActualHeight + 4), Border3DStyle.Raised)
                HeavyGraphics.FillRectangle(SystemBrushes.Control, 0, 0, CInt(ActualWidth) - 2, CInt(ActualHeight))
            End If
        End If

        '' Draw Bitmap to DrawingContext
        ' The bitmap source copies the pixels, so the GDI handle made for it is deleted after.
        Dim hBitmap = HeavyBitmap.GetHbitmap
        ' A null palette and an empty source rectangle convert the whole bitmap. The result is
        ' drawn at the element's ActualWidth by ActualHeight in WPF units.
        drawingContext.DrawImage(System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, _
            IntPtr.Zero, Windows.Int32Rect.Empty, Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions), _
            New Windows.Rect(0, 0, ActualWidth, ActualHeight))
        WindowsApi.DeleteObject(hBitmap)
    End Sub

    ''' <summary>
    ''' A new bitmap is made only on the first render or when the bitmap's pixel size no longer
    ''' matches the element's ActualWidth and ActualHeight. Otherwise the cached pair is reused.
    ''' </summary>
    Private Sub SetBitmapSize()
        If IsNothing(HeavyBitmap) Then
            CreateBitmap()
        Else
            If New Windows.Size(HeavyBitmap.Width, HeavyBitmap.Height) <> New Windows.Size(ActualWidth, ActualHeight) Then
                CreateBitmap()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Frees the previous bitmap and Graphics before replacing both. OnRender's guard keeps both
    ''' sizes at 1 or more, so CInt never gives 0 here.
    ''' </summary>
    Private Sub CreateBitmap()
        If Not IsNothing(HeavyBitmap) Then HeavyBitmap.Dispose()
        If Not IsNothing(HeavyGraphics) Then HeavyGraphics.Dispose()

        HeavyBitmap = New Bitmap(CInt(ActualWidth), CInt(ActualHeight))
        HeavyGraphics = Graphics.FromImage(HeavyBitmap)
    End Sub

#Region "Dispose Pattern"
    ''' <summary>
    ''' Set after the first Dispose call, so later calls release nothing again.
    ''' </summary>
    Private disposedValue As Boolean
    ''' <summary>
    ''' The managed GDI+ objects are released only when disposing is True, which is how the public
    ''' Dispose calls it.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(HeavyBitmap) Then HeavyBitmap.Dispose()
                If Not IsNothing(HeavyGraphics) Then HeavyGraphics.Dispose()
            End If
        End If
        ' Marked as disposed whether or not disposing was True.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that no finalizer needs to run for this object once cleanup
        ' has been done here.
        GC.SuppressFinalize(Me)
    End Sub


#End Region
End Class

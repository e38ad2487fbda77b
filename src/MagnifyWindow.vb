' Draws a magnified copy of the window's content grid around the mouse pointer whenever
' MagnifyAmount is not close to 1. Changes to MagnifyAmount go through the dependency-property
' callback, and each mouse move records the pointer position; both then rebuild the lens in
' SetMagnifier. OnApplyTemplate swaps the placeholder parts for the named template parts, sizes
' and places the container, then calls SetMagnifier so a value set earlier takes effect. The
' container visibility that SetMagnifier sets decides whether UpdateCaptionButtonVisibilities
' shows custom caption buttons or Aero ones.
Imports System.Windows.Shell
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls

''' <summary>
''' A base class for a MagnifyWindow. All it does is expose a MagnifyAmount property, implement a MagnifyWindowTemplate, and allow you to assign a special custom-drawn surface (usually a VisualBrush of the window) to the Fill of some part of the template that will "appear" to be a LensFlare or Lens Magnification.
''' </summary>
Public Class MagnifyWindow
    Inherits AeroWindow
    ''' <summary>
    ''' Placeholder elements let SetMagnifier run before any template is applied. OnApplyTemplate
    ''' replaces them with the template parts.
    ''' </summary>
    Protected PART_MagnifierSurface As Shape = New Rectangle
    Protected PART_MagnifierContainer As ContentControl = New ContentControl
    Protected MousePosition As Point
    ''' <summary>
    ''' The default of 1.0 leaves the lens off until the value changes. The callback can fire before
    ''' any template is applied, so it may run against the placeholder parts.
    ''' </summary>
    Public Shared ReadOnly MagnifyAmountProperty As DependencyProperty = DependencyProperty.Register(NameOf(MagnifyAmount), GetType(Double), GetType(MagnifyWindow), New PropertyMetadata(1.0, AddressOf OnMagnifyAmountChangedStatic))

    Public Property MagnifyAmount As Double
        Get
            Return GetValue(MagnifyAmountProperty)
        End Get

        Set
            SetValue(MagnifyAmountProperty, Value)
        End Set
    End Property

    Protected Overrides Sub OnTitleBarChanged()
        ' A window with no TitleBarContent gets the normal magnifier template; otherwise it gets
        ' the variant that hosts the title bar content.
        Template = If(IsNothing(TitleBarContent), Templates.MagnifyWindowNormalTemplate, Templates.MagnifyWindowTitleBarContentTemplate)
    End Sub

    Protected Shared Sub OnMagnifyAmountChangedStatic(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(sender, MagnifyWindow).SetMagnifier()
    End Sub

    Protected Overridable Sub SetMagnifier()
        ' The 0.01 tolerance treats values near 1 as off: 1.005 hides the lens, while 1.02 shows
        ' it.
        If Math.Abs(MagnifyAmount - 1) > 0.01 Then
            If PART_MagnifierContainer.Visibility = Visibility.Hidden Then
                PART_MagnifierContainer.Visibility = Visibility.Visible
            End If

            Dim magnifiedBrush = New VisualBrush(PART_ContentGrid)
            ' The Viewbox is the area of the content grid shown in the lens, MagnifyAmount times
            ' smaller than the surface and centred on the pointer. For a 400x300 surface, an
            ' amount of 2 and a pointer at (500,200), it becomes (400,125,200,150). That 200x150
            ' area is stretched over the whole surface, which doubles it.
            magnifiedBrush.Viewbox = New Rect(MousePosition.X - PART_MagnifierSurface.ActualWidth / 2 / MagnifyAmount, MousePosition.Y - PART_MagnifierSurface.ActualHeight / 2 / MagnifyAmount, PART_MagnifierSurface.ActualWidth / MagnifyAmount, PART_MagnifierSurface.ActualHeight / MagnifyAmount)
            ' A relative Viewport of 0..1 makes the brush fill the whole surface. An absolute
            ' Viewbox keeps the rectangle above in device-independent pixels.
            magnifiedBrush.ViewportUnits = BrushMappingMode.RelativeToBoundingBox
            magnifiedBrush.Viewport = New Rect(0, 0, 1, 1)
            magnifiedBrush.ViewboxUnits = BrushMappingMode.Absolute
            PART_MagnifierSurface.Fill = magnifiedBrush

            ' This offsets the top-left-aligned container by half the surface size, which centres
            ' the lens on the pointer. The earlier example gives a translation of (300,50).
            PART_MagnifierContainer.RenderTransform = New TranslateTransform(MousePosition.X - PART_MagnifierSurface.ActualWidth / 2, MousePosition.Y - PART_MagnifierSurface.ActualHeight / 2)
        Else
            ' The brush is cleared only when the container is Visible, which drops the reference
            ' to the content grid. Hidden, unlike Collapsed, keeps the container's layout slot.
            If PART_MagnifierContainer.Visibility = Visibility.Visible Then
                PART_MagnifierSurface.Fill = Nothing
                PART_MagnifierContainer.Visibility = Visibility.Hidden
            End If
        End If

        ' The buttons follow the container visibility set above.
        UpdateCaptionButtonVisibilities()
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' If the template lacks a part, or the part has the wrong type, a new detached element is
        ' used instead, so later code never works on Nothing.
        Dim part = Me.Template.FindName("PART_MagnifierSurface", Me)
        If TypeOf part Is Shape Then
            PART_MagnifierSurface = part
        Else
            PART_MagnifierSurface = New Rectangle
        End If

        part = Me.Template.FindName("PART_MagnifierContainer", Me)
        If TypeOf part Is ContentControl Then
            PART_MagnifierContainer = part
        Else
            PART_MagnifierContainer = New ContentControl
        End If

        'Sets values for the MagnifierContainer's position/size.
        Grid.SetRowSpan(PART_MagnifierContainer, 4)
        Grid.SetColumnSpan(PART_MagnifierContainer, 3)
        PART_MagnifierContainer.Width = 400
        PART_MagnifierContainer.Height = 300
        ' Turning off hit testing lets mouse input reach the content under the lens and keeps the
        ' lens from catching the pointer it follows.
        PART_MagnifierContainer.IsHitTestVisible = False
        PART_MagnifierContainer.VerticalAlignment = VerticalAlignment.Top
        PART_MagnifierContainer.HorizontalAlignment = HorizontalAlignment.Left

        SetMagnifier()
    End Sub

    Protected Overrides Sub OnPreviewMouseMove(e As MouseEventArgs)
        MyBase.OnPreviewMouseMove(e)

        ' The position is relative to the window, and SetMagnifier uses it for both the Viewbox
        ' and the translation.
        MousePosition = e.GetPosition(Me)
        SetMagnifier()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)

        ' After a 400 ms delay the lens fades to transparent over 100 ms. Only Opacity is
        ' animated, so Visibility and the brush stay as they are.
        Dim fadeOut As New DoubleAnimation(0, New Duration(TimeSpan.FromMilliseconds(100))) With {.BeginTime = TimeSpan.FromMilliseconds(400)}
        PART_MagnifierContainer.BeginAnimation(UIElement.OpacityProperty, fadeOut)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)

        ' Starting this animation replaces any pending fade-out on Opacity, so re-entering within
        ' 400 ms cancels the fade.
        Dim fadeIn As New DoubleAnimation(1, New Duration(TimeSpan.FromMilliseconds(100)))
        PART_MagnifierContainer.BeginAnimation(UIElement.OpacityProperty, fadeIn)
    End Sub

    Public Overrides Sub UpdateCaptionButtonVisibilities()
        Try
            If PART_MagnifierContainer.Visibility = Visibility.Visible Then 'We're dragging the image in the magnifier with the aeroglass maxing/minning button on the caption -- don't do it. We will just close.
                ' While the lens is visible, the Aero caption buttons are switched off and the
                ' template's own buttons are shown through the read-only visibility keys.
                WindowChrome.GetWindowChrome(Me).UseAeroCaptionButtons = False
                SetValue(CloseButtonVisibilityKey, Visibility.Visible)
                ' A window that cannot be resized shows only the close button.
                If ResizeMode = Windows.ResizeMode.NoResize Then
                    SetValue(RestoreButtonVisibilityKey, Visibility.Collapsed)
                    SetValue(MinimizeButtonVisibilityKey, Visibility.Collapsed)
                    SetValue(MaximizeButtonVisibilityKey, Visibility.Collapsed)
                Else
                    ' A maximized window shows restore in place of maximize; otherwise it shows
                    ' maximize and hides restore.
                    If WindowState = Windows.WindowState.Maximized Then
                        SetValue(MinimizeButtonVisibilityKey, Visibility.Visible)
                        SetValue(RestoreButtonVisibilityKey, Visibility.Visible)
                        SetValue(MaximizeButtonVisibilityKey, Visibility.Collapsed)
                    Else
                        SetValue(MinimizeButtonVisibilityKey, Visibility.Visible)
                        SetValue(RestoreButtonVisibilityKey, Visibility.Collapsed)
                        SetValue(MaximizeButtonVisibilityKey, Visibility.Visible)
                    End If
                End If
            Else
                WindowChrome.GetWindowChrome(Me).UseAeroCaptionButtons = True
                MyBase.UpdateCaptionButtonVisibilities()
            End If
        Catch ex As Exception
            ' Any exception above falls back to the same path as a hidden lens: Aero buttons and
            ' the base class's visibility logic.
            WindowChrome.GetWindowChrome(Me).UseAeroCaptionButtons = True
            MyBase.UpdateCaptionButtonVisibilities()
        End Try
    End Sub
End Class

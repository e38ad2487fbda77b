' Provides a WPF window that extends the glass frame into its client area through an attached
' WindowChrome, and exposes the sizes and visibilities that its templates lay out. FrameExtension,
' ResizeBorderExtension and CaptionHeight each run UpdateAllAeroProperties, which adds them to
' system metrics to produce the read-only actual frame, resize-border and caption values. The
' change callbacks of those actual values write them into the chrome and lay out the template's
' chrome grid. The system-applicable metrics must exist before that step, so the constructor
' computes them first. Desktop composition, AlwaysShowBasicFrame, ResizeMode and WindowState
' together decide whether the basic frame and caption buttons are shown; TitleBarContent selects
' the template, OnApplyTemplate binds the named grids, and WindowStyle is held at
' SingleBorderWindow.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows
Public Class AeroWindow
    Inherits WndProcWindow

    ''' <summary>
    ''' Starts as a detached grid so the layout methods can run before any template is applied.
    ''' OnApplyTemplate swaps in the template's PART_ChromeGrid and reruns SetRowsAndColumns, so
    ''' values written during construction go to this initial grid and are then rebuilt on the real
    ''' one.
    ''' </summary>
    Protected PART_ChromeGrid As Controls.Grid = New Controls.Grid
    ''' <summary>
    ''' Serves the same role for the content grid. The system-menu command reads its first column
    ''' and first two rows, which only have definitions after SetContentLocation has run.
    ''' </summary>
    Protected PART_ContentGrid As Controls.Grid = New Controls.Grid

    Public Sub New()
        MyBase.New()
        ' MyBase.Background is the Window's own brush, made transparent so the glass extended by
        ' WindowChrome can show through. The unqualified Background on the next line is this
        ' class's separate dependency property, which gets white instead.
        MyBase.Background = Brushes.Transparent
        Background = Brushes.White
        ' Kept in a local so the same delegate instance is later handed to RemoveValueChanged.
        ' Requerying commands makes the maximize and restore CanExecute tests, which read
        ' WindowState, run again at once.
        Dim windowStateChanged As EventHandler = Sub(sender, e)
                                                     Input.CommandManager.InvalidateRequerySuggested()
                                                     UpdateCaptionButtonVisibilities()

                                                 End Sub
        DependencyPropertyDescriptor.FromProperty(Window.WindowStateProperty,
                                                  GetType(AeroWindow)).AddValueChanged(Me, windowStateChanged)
        ' Any WindowStyle change goes to Me_WindowStyleChanged, which forces the style back to
        ' SingleBorderWindow.
        DependencyPropertyDescriptor.FromProperty(Window.WindowStyleProperty,
                                                  GetType(AeroWindow)).AddValueChanged(Me,
                                                  AddressOf Me_WindowStyleChanged)
        ' The descriptors hold their handlers strongly, so they are removed when the window
        ' closes, or the closed window could never be collected.
        AddHandler Closed, Sub(sender, e)
                               DependencyPropertyDescriptor.FromProperty(Window.WindowStateProperty,
                                                                         GetType(AeroWindow)).RemoveValueChanged(Me, windowStateChanged)
                               DependencyPropertyDescriptor.FromProperty(Window.WindowStyleProperty,
                                                                         GetType(AeroWindow)).RemoveValueChanged(Me, AddressOf Me_WindowStyleChanged)
                           End Sub

        ' The chrome is attached before any values are computed. The change callbacks of the
        ' actual-thickness and caption-height properties fetch it with GetWindowChrome and write
        ' to it.
        Dim shellChrome As New Shell.WindowChrome
        Shell.WindowChrome.SetWindowChrome(Me, shellChrome)
        ' Order matters here. The system-applicable metrics are the base that
        ' UpdateActualFrameThickness adds the extensions to, so they are set first. The three
        ' actual values follow, and their callbacks push glass thickness, resize border and
        ' caption height into the chrome. Basic-frame visibility comes last.
        UpdateSystemApplicableProperties()
        UpdateAllAeroProperties()
        SetBasicFrameVisibility()

        ' The overridable picks the template, so a derived window starts with its own.
        OnTitleBarChanged()
        ' Close is always allowed. The handler forwards the sender, which is the window the
        ' binding is registered on, to SystemCommands.
        Dim closeCommandBinding As _
            Input.CommandBinding _
            = New Input.CommandBinding(SystemCommands.CloseWindowCommand,
                                       (Sub(sender As Object, e As Input.ExecutedRoutedEventArgs)
                                            SystemCommands.CloseWindow(sender)
                                        End Sub),
                                       (Sub(sender As Object, e As Input.CanExecuteRoutedEventArgs)
                                            e.CanExecute = True
                                        End Sub))
        Dim maximizeCommandBinding As _
            Input.CommandBinding _
            = New Input.CommandBinding(SystemCommands.MaximizeWindowCommand,
                                       (Sub(sender As Object, e As Input.ExecutedRoutedEventArgs)
                                            SystemCommands.MaximizeWindow(sender)
                                        End Sub),
                                       (Sub(sender As Object, e As Input.CanExecuteRoutedEventArgs)
                                            ' Maximize is offered only for resizable modes, and
                                            ' only while the window is not already maximized. For
                                            ' example, ResizeMode CanMinimize gives False whatever
                                            ' the state.
                                            e.CanExecute =
                                            ((ResizeMode = ResizeMode.CanResize) _
                                                 Or (ResizeMode = ResizeMode.CanResizeWithGrip)) _
                                             And (WindowState <> WindowState.Maximized)
                                        End Sub))
        Dim restoreCommandBinding As _
            Input.CommandBinding _
            = New Input.CommandBinding(SystemCommands.RestoreWindowCommand,
                                       (Sub(sender As Object,
                                            e As Input.ExecutedRoutedEventArgs)
                                            SystemCommands.RestoreWindow(sender)
                                        End Sub),
                                       (Sub(sender As Object, e As Input.CanExecuteRoutedEventArgs)
                                            ' Mirrors the maximize test: restore is offered only
                                            ' when the window is resizable and currently
                                            ' maximized. For a resizable window, exactly one of
                                            ' the two commands is enabled at a time.
                                            e.CanExecute = ((ResizeMode = ResizeMode.CanResize) _
                                                  Or (ResizeMode = ResizeMode.CanResizeWithGrip)) _
                                              And (WindowState = WindowState.Maximized)
                                        End Sub))
        Dim minimizeCommandBinding As _
            Input.CommandBinding _
            = New Input.CommandBinding(SystemCommands.MinimizeWindowCommand,
                                       (Sub(sender As Object, e As Input.ExecutedRoutedEventArgs)
                                            SystemCommands.MinimizeWindow(sender)
                                        End Sub),
                                       (Sub(sender As Object, e As Input.CanExecuteRoutedEventArgs)
                                            ' Minimize is allowed for every mode except NoResize.
                                            ' CanMinimize therefore enables minimize while
                                            ' maximize and restore stay disabled.
                                            e.CanExecute = ResizeMode <> ResizeMode.NoResize
                                        End Sub))
        Dim showSystemMenuCommandBinding As _
            Input.CommandBinding _
            = New Input.CommandBinding(SystemCommands.ShowSystemMenuCommand,
                                       (Sub(sender As Object, e As Input.ExecutedRoutedEventArgs)
                                            Try
                                                ' The menu opens at the point just right of the
                                                ' content grid's left frame column and below its top
                                                ' frame row plus caption row, converted to screen
                                                ' coordinates. For example, a width of 8 and heights
                                                ' of 8 and 23 put it at (8, 31) relative to the
                                                ' window.
                                                SystemCommands.ShowSystemMenu(DirectCast(sender, Window),
                                                                              PointToScreen _
                                                                              (New Point(PART_ContentGrid.ColumnDefinitions _
                                                                                         (0).ActualWidth,
                                                                                         PART_ContentGrid.RowDefinitions _
                                                                                         (0).ActualHeight _
                                                                                         + PART_ContentGrid.RowDefinitions _
                                                                                         (1).ActualHeight)))
                                            Catch ex As Exception
                                            End Try
                                        End Sub),
                                       (Sub(sender As Object, e As Input.CanExecuteRoutedEventArgs)
                                            e.CanExecute = True
                                        End Sub))
        ' Registered on the window itself, so these commands route here from any element inside
        ' it.
        CommandBindings.Add(closeCommandBinding)
        CommandBindings.Add(maximizeCommandBinding)
        CommandBindings.Add(restoreCommandBinding)
        CommandBindings.Add(minimizeCommandBinding)
        CommandBindings.Add(showSystemMenuCommandBinding)
        ' Runs last so the button visibility properties hold computed values from the start rather
        ' than their metadata defaults.
        UpdateCaptionButtonVisibilities()
    End Sub
#Region "DependencyProperties"

#Region "TitleBarContent"

    ''' <summary>
    ''' Changing the extension recomputes all three actual values through OnFrameExtensionChanged.
    ''' The value is either Full or a set of per-side amounts added to the system frame, where a
    ''' side left as Nothing gets no glass.
    ''' </summary>
    Public Shared FrameExtensionProperty As DependencyProperty = _
      DependencyProperty.Register("FrameExtension", _
        GetType(WindowFrameThickness), GetType(AeroWindow), _
        New PropertyMetadata( _
            AddressOf OnFrameExtensionChangedStatic))

    ''' <summary>
    ''' Works like FrameExtension, but for the band in which the window can be resized;
    ''' UpdateActualResizeBorderThickness reads it.
    ''' </summary>
    Public Shared ResizeBorderExtensionProperty As DependencyProperty = _
      DependencyProperty.Register("ResizeBorderExtension",
        GetType(WindowFrameThickness), GetType(AeroWindow),
        New PropertyMetadata(
            AddressOf OnResizeBorderExtensionChangedStatic))

    ''' <summary>
    ''' Holds either DefaultHeight, which derives the caption from the frame and resize border, or
    ''' an explicit value that UpdateActualCaptionHeight uses as it is.
    ''' </summary>
    Public Shared CaptionHeightProperty As DependencyProperty = _
      DependencyProperty.Register("CaptionHeight",
        GetType(CaptionHeight), GetType(AeroWindow),
        New PropertyMetadata(
            AddressOf OnCaptionHeightChangedStatic))

    ''' <summary>
    ''' Registered on AeroWindow under the name Background, so it is a separate property from the
    ''' Window's own background and defaults to white. The constructor relies on the two being
    ''' distinct.
    ''' </summary>
    Public Shared BackgroundProperty As DependencyProperty = _
     DependencyProperty.Register("Background",
       GetType(Brush), GetType(AeroWindow),
       New PropertyMetadata(Brushes.White))

    ''' <summary>
    ''' Whether this is Nothing decides which of the two templates OnTitleBarChanged applies.
    ''' </summary>
    Public Shared TitleBarContentProperty As DependencyProperty = _
      DependencyProperty.Register("TitleBarContent", _
        GetType(UIElement), GetType(AeroWindow), _
        New PropertyMetadata(New PropertyChangedCallback( _
            AddressOf OnTitleBarChangedStatic)))

    Public Property TitleBarContent As UIElement
        Get
            Return GetValue(TitleBarContentProperty)
        End Get
        Set(ByVal value As UIElement)
            SetValue(TitleBarContentProperty, value)
        End Set
    End Property
    Property FrameExtension As WindowFrameThickness
        Get
            Return GetValue(FrameExtensionProperty)
        End Get
        Set(value As WindowFrameThickness)
            SetValue(FrameExtensionProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The key stays protected, so only this class and derived ones can write the value; other code
    ''' reads it through ActualFrameThicknessProperty. A Full frame extension produces -1 on every
    ''' side.
    ''' </summary>
    Protected Shared ActualFrameThicknessKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("ActualFrameThickness",
        GetType(Thickness), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnActualFrameThicknessChangedStatic))

    Public Shared ActualFrameThicknessProperty As Object =
        ActualFrameThicknessKey.DependencyProperty
    Public Property ActualFrameThickness As Thickness
        Get
            Return GetValue(ActualFrameThicknessProperty)
        End Get
        Private Set(value As Thickness)
            SetValue(ActualFrameThicknessKey, value)
        End Set
    End Property

    Property ResizeBorderExtension As WindowFrameThickness
        Get
            Return GetValue(ResizeBorderExtensionProperty)
        End Get
        Set(value As WindowFrameThickness)
            SetValue(ResizeBorderExtensionProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Written only by UpdateActualResizeBorderThickness. Its change callback copies the value into
    ''' the chrome's ResizeBorderThickness.
    ''' </summary>
    Protected Shared ActualResizeBorderThicknessKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("ActualResizeBorderThickness",
        GetType(Thickness), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnActualResizeBorderThicknessChangedStatic))


    Public Shared ActualResizeBorderThicknessProperty As Object = ActualResizeBorderThicknessKey.DependencyProperty

    Public Property ActualResizeBorderThickness As Thickness
        Get
            Return GetValue(ActualResizeBorderThicknessProperty)
        End Get
        Private Set(value As Thickness)
            SetValue(ActualResizeBorderThicknessKey, value)
        End Set
    End Property

    Property CaptionHeight As CaptionHeight
        Get
            Return GetValue(CaptionHeightProperty)
        End Get
        Set(value As CaptionHeight)
            SetValue(CaptionHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Written only by UpdateActualCaptionHeight. Its change callback copies the value into the
    ''' chrome's CaptionHeight.
    ''' </summary>
    Protected Shared ActualCaptionHeightKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("ActualCaptionHeight",
        GetType(Double), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnActualCaptionHeightChangedStatic))

    Public Shared ActualCaptionHeightProperty As DependencyProperty = ActualCaptionHeightKey.DependencyProperty

    Public Property ActualCaptionHeight As Double
        Get
            Return GetValue(ActualCaptionHeightProperty)
        End Get
        Private Set(value As Double)
            SetValue(ActualCaptionHeightKey, value)
        End Set
    End Property

    Public Property Background As Brush
        Get
            Return GetValue(BackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(BackgroundProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The three system-applicable values are the system frame and caption sizes for the current
    ''' ResizeMode and WindowStyle, set by UpdateSystemApplicableProperties. They are the bases that
    ''' frame extensions are added to, and the fixed sizes used for the content grid.
    ''' </summary>
    Protected Shared SystemApplicableVerticalFrameWidthKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("SystemApplicableVerticalFrameWidth", _
        GetType(Double), GetType(AeroWindow), New _
          PropertyMetadata(AddressOf OnSystemApplicablePropertyChangedStatic))

    Public Shared SystemApplicableVerticalFrameWidthProperty As DependencyProperty = SystemApplicableVerticalFrameWidthKey.DependencyProperty

    Public ReadOnly Property SystemApplicableVerticalFrameWidth As Double
        Get
            Return GetValue(SystemApplicableVerticalFrameWidthProperty)
        End Get
    End Property


    Protected Shared SystemApplicableHorizontalFrameHeightKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("SystemApplicableHorizontalFrameHeight", _
        GetType(Double), GetType(AeroWindow), New _
          PropertyMetadata(AddressOf OnSystemApplicablePropertyChangedStatic))

    Public Shared SystemApplicableHorizontalFrameHeightProperty As DependencyProperty = SystemApplicableHorizontalFrameHeightKey.DependencyProperty

    Public ReadOnly Property SystemApplicableHorizontalFrameHeight As Double
        Get
            Return GetValue(SystemApplicableHorizontalFrameHeightProperty)
        End Get
    End Property

    Protected Shared SystemApplicableCaptionHeightKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("SystemApplicableCaptionHeight", _
        GetType(Double), GetType(AeroWindow), New _
          PropertyMetadata(AddressOf OnSystemApplicablePropertyChangedStatic))

    Public Shared SystemApplicableCaptionHeightProperty As DependencyProperty = SystemApplicableCaptionHeightKey.DependencyProperty

    Public ReadOnly Property SystemApplicableCaptionHeight As Double
        Get
            Return GetValue(SystemApplicableCaptionHeightProperty)
        End Get
    End Property
    Protected Shared BackgroundVisibilityKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("BackgroundVisibility", _
        GetType(Visibility), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnAlwaysShowBasicFrameChangedStatic))

    ''' <summary>
    ''' Collapsed when glass is available and the basic frame is not forced, Visible otherwise;
    ''' SetBasicFrameVisibility sets it. This key's callback is OnAlwaysShowBasicFrameChangedStatic,
    ''' so a change in this value also reapplies the glass thickness.
    ''' </summary>
    Protected Shared BasicFrameVisibilityKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("BasicFrameVisibility", _
        GetType(Visibility), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnAlwaysShowBasicFrameChangedStatic))

    Public Shared BackgroundVisibilityProperty As DependencyProperty = _
      BackgroundVisibilityKey.DependencyProperty

    Public Shared BasicFrameVisibilityProperty As DependencyProperty = _
      BasicFrameVisibilityKey.DependencyProperty

    ''' <summary>
    ''' When True, the glass extension is dropped and the buttons are made Visible, even while
    ''' composition is on.
    ''' </summary>
    Public Shared AlwaysShowBasicFrameProperty As DependencyProperty = _
      DependencyProperty.Register("AlwaysShowBasicFrame", _
        GetType(Boolean), GetType(AeroWindow), _
        New PropertyMetadata(AddressOf OnAlwaysShowBasicFrameChangedStatic))

    Public Property AlwaysShowBasicFrame As Boolean
        Get
            Return GetValue(AlwaysShowBasicFrameProperty)
        End Get
        Set(value As Boolean)
            SetValue(AlwaysShowBasicFrameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Set by UpdateCaptionButtonVisibilities. The public property setter also writes through the
    ''' key, so other code can change the value until the next update overwrites it.
    ''' </summary>
    Protected Shared ReadOnly CloseButtonVisibilityKey As _
      DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("CloseButtonVisibility", _
          GetType(Visibility), GetType(AeroWindow), _
            New PropertyMetadata())

    Public Shared ReadOnly CloseButtonVisibilityProperty As Object = _
      CloseButtonVisibilityKey.DependencyProperty

    Property CloseButtonVisibility As Visibility
        Get
            Return GetValue(CloseButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(CloseButtonVisibilityKey, value)
        End Set
    End Property

    Protected Shared ReadOnly MaximizeButtonVisibilityKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("MaximizeButtonVisibility", _
        GetType(Visibility), GetType(AeroWindow), _
          New PropertyMetadata())

    Public Shared ReadOnly MaximizeButtonVisibilityProperty As Object =
      MaximizeButtonVisibilityKey.DependencyProperty

    Property MaximizeButtonVisibility As Visibility
        Get
            Return GetValue(MaximizeButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(MaximizeButtonVisibilityKey, value)
        End Set
    End Property

    Protected Shared ReadOnly RestoreButtonVisibilityKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("RestoreButtonVisibility", _
        GetType(Visibility), GetType(AeroWindow), _
          New PropertyMetadata())

    Public Shared ReadOnly RestoreButtonVisibilityProperty As Object = _
      RestoreButtonVisibilityKey.DependencyProperty

    Property RestoreButtonVisibility As Visibility
        Get
            Return GetValue(RestoreButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(RestoreButtonVisibilityKey, value)
        End Set
    End Property

    Protected Shared ReadOnly MinimizeButtonVisibilityKey As DependencyPropertyKey = _
      DependencyProperty.RegisterReadOnly("MinimizeButtonVisibility", _
        GetType(Visibility), GetType(AeroWindow), _
          New PropertyMetadata())

    Public Shared ReadOnly MinimizeButtonVisibilityProperty As Object = _
      MinimizeButtonVisibilityKey.DependencyProperty

    Property MinimizeButtonVisibility As Visibility
        Get
            Return GetValue(MinimizeButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(MinimizeButtonVisibilityKey, value)
        End Set
    End Property
#Region "Received Delegate Handlers"

    ''' <summary>
    ''' The static callbacks only cast the sender and forward to the instance overridables, which
    ''' are where derived windows change behavior.
    ''' </summary>
    Protected Shared Sub OnTitleBarChangedStatic(ByVal sender _
      As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        DirectCast(sender, AeroWindow).OnTitleBarChanged()
    End Sub


    Protected Shared Sub OnResizeBorderExtensionChangedStatic(sender As DependencyObject,
                                                              ByVal e As DependencyPropertyChangedEventArgs)
        ' Returns early when the old and new values compare equal, so assigning an equal extension
        ' does not recompute the actual values.
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnResizeBorderExtensionChanged()
    End Sub


    Protected Shared Sub OnCaptionHeightChangedStatic(sender As DependencyObject,
                                                       ByVal e As DependencyPropertyChangedEventArgs)
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnCaptionHeightChanged()
    End Sub

    Protected Shared Sub OnActualResizeBorderThicknessChangedStatic(sender As DependencyObject,
                                                                     ByVal e As DependencyPropertyChangedEventArgs)
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnActualResizeBorderThicknessChanged()
    End Sub

    Protected Shared Sub OnFrameExtensionChangedStatic(sender As DependencyObject,
                                                        ByVal e As DependencyPropertyChangedEventArgs)
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnFrameExtensionChanged()
    End Sub

    ''' <summary>
    ''' Returns without touching the chrome when the old and new values compare equal. The value can
    ''' be written several times with the same numbers, since UpdateAllAeroProperties reaches
    ''' UpdateActualFrameThickness up to three times.
    ''' </summary>
    Protected Shared Sub OnActualFrameThicknessChangedStatic(sender As DependencyObject,
                                                              ByVal e As DependencyPropertyChangedEventArgs)
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnActualFrameThicknessChanged()
    End Sub

    Protected Shared Sub OnActualCaptionHeightChangedStatic(sender As DependencyObject,
                                                             ByVal e As DependencyPropertyChangedEventArgs)
        If e.OldValue = e.NewValue Then
            Return
        End If

        DirectCast(sender, AeroWindow).OnActualCaptionheightChanged()
    End Sub

    ''' <summary>
    ''' There is no equality check here, so every change to any of the three system-applicable
    ''' values reaches the overridable.
    ''' </summary>
    Protected Shared Sub OnSystemApplicablePropertyChangedStatic(sender As DependencyObject,
                                                                  ByVal e As DependencyPropertyChangedEventArgs)

        DirectCast(sender, AeroWindow).OnSystemApplicablePropertyChanged()
    End Sub

    ''' <summary>
    ''' Shared by AlwaysShowBasicFrame and both visibility keys. A change to any of them refreshes
    ''' basic-frame visibility and the glass thickness.
    ''' </summary>
    Protected Shared Sub OnAlwaysShowBasicFrameChangedStatic(sender As DependencyObject,
                                                              ByVal e As DependencyPropertyChangedEventArgs)

        DirectCast(sender, AeroWindow).OnAlwaysShowBasicFrameChanged()
    End Sub
#End Region
#Region "Received Overrides"

    Protected Overridable Sub OnTitleBarChanged()
        ' Nothing selects the normal template, and anything else selects the template that hosts
        ' the title bar content. Replacing the template leads to OnApplyTemplate, which looks up
        ' the named grids again.
        Template = If(IsNothing(TitleBarContent), Templates.AeroWindowNormalTemplate, Templates.AeroWindowTitleBarContentTemplate)
    End Sub

    Protected Overridable Sub OnActualFrameThicknessChanged()
        ' With composition on and the basic frame forced, glass is turned off and the method
        ' returns before SetRowsAndColumns, so the chrome grid keeps its previous rows and
        ' columns. Without composition, the glass thickness is still written and the grid is laid
        ' out from the actual frame.
        If (WindowsApi.IsDesktopCompositionEnabled()) Then

            If (AlwaysShowBasicFrame) Then

                Shell.WindowChrome.GetWindowChrome(Me).GlassFrameThickness = New Thickness(0)

                Return

            End If
        End If
        Shell.WindowChrome.GetWindowChrome(Me).GlassFrameThickness =
          ActualFrameThickness
        SetRowsAndColumns()
    End Sub

    Protected Overridable Sub OnAlwaysShowBasicFrameChanged()
        ' Visibility is set first, then the glass thickness, which reads AlwaysShowBasicFrame to
        ' choose between zero and the actual frame.
        SetBasicFrameVisibility()
        OnActualFrameThicknessChanged()

    End Sub

    ''' <summary>
    ''' Each of the three inputs recomputes all three actual values. The caption height depends on
    ''' the frame and the resize border, and the resize border may copy the frame.
    ''' </summary>
    Protected Overridable Sub OnFrameExtensionChanged()
        UpdateAllAeroProperties()
    End Sub

    Protected Overridable Sub OnResizeBorderExtensionChanged()
        UpdateAllAeroProperties()
    End Sub

    Protected Overridable Sub OnActualResizeBorderThicknessChanged()
        ' Pushed into the chrome, which uses it as the band along each edge where dragging resizes
        ' the window.
        Shell.WindowChrome.GetWindowChrome(Me).
                              ResizeBorderThickness = _
                                                        ActualResizeBorderThickness
    End Sub

    Protected Overridable Sub OnCaptionHeightChanged()
        UpdateAllAeroProperties()
    End Sub

    Protected Overridable Sub OnActualCaptionheightChanged()
        ' Pushed into the chrome, which uses it as the height of its draggable caption area.
        Shell.WindowChrome.
              GetWindowChrome(Me). _
              CaptionHeight = ActualCaptionHeight
    End Sub

    ''' <summary>
    ''' Empty hook, reached whenever one of the system-applicable values changes; derived windows
    ''' can override it.
    ''' </summary>
    Protected Overridable Sub OnSystemApplicablePropertyChanged()

    End Sub
#End Region
#End Region
#End Region

    ''' <summary>
    ''' Checks composition first. Without glass, or with the basic frame forced, the buttons are
    ''' Visible. With glass active they are Hidden, which keeps their layout space but draws
    ''' nothing. In both cases NoResize collapses minimize, maximize and restore, leaving only
    ''' close.
    ''' </summary>
    Public Overridable Sub UpdateCaptionButtonVisibilities()


        If (Not WindowsApi.IsDesktopCompositionEnabled()) _
        Or AlwaysShowBasicFrame Then
            SetValue(CloseButtonVisibilityKey, _
                Visibility.Visible)
            If ResizeMode = ResizeMode.NoResize Then
                SetValue(RestoreButtonVisibilityKey, Visibility.Collapsed)
                SetValue(MinimizeButtonVisibilityKey, Visibility.Collapsed)
                SetValue(MaximizeButtonVisibilityKey, Visibility.Collapsed)
            Else

                ' Maximize is Collapsed rather than Hidden when the window is maximized, so the
                ' restore button takes its slot.
                If WindowState = WindowState.Maximized Then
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
            ' Hidden keeps each slot's size, so the layout stays the same as in the visible case.
            SetValue(CloseButtonVisibilityKey, Visibility.Hidden)
            If ResizeMode = ResizeMode.NoResize Then
                SetValue(RestoreButtonVisibilityKey, Visibility.Collapsed)
                SetValue(MinimizeButtonVisibilityKey, Visibility.Collapsed)
                SetValue(MaximizeButtonVisibilityKey, Visibility.Collapsed)
            Else

                If WindowState = WindowState.Maximized Then
                    SetValue(MinimizeButtonVisibilityKey, Visibility.Hidden)
                    SetValue(RestoreButtonVisibilityKey, Visibility.Hidden)
                    SetValue(MaximizeButtonVisibilityKey, Visibility.Collapsed)
                Else

                    SetValue(MinimizeButtonVisibilityKey, Visibility.Hidden)
                    SetValue(RestoreButtonVisibilityKey, Visibility.Collapsed)
                    SetValue(MaximizeButtonVisibilityKey, Visibility.Hidden)

                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Full gives -1 on every side, which WindowChrome reads as glass over the whole window and
    ''' SetRowsAndColumns detects by the top value. Otherwise each set side adds its extension to
    ''' the system frame. A side left as Nothing gets 0, meaning no glass on that side.
    ''' </summary>
    Public Sub UpdateActualFrameThickness()
        If FrameExtension.Equals(WindowFrameThickness.Full) Then
            ActualFrameThickness = New Thickness(-1)
        Else

            Dim leftThickness As Double = 0
            Dim rightThickness As Double = 0
            Dim topThickness As Double = 0
            Dim bottomThickness As Double = 0


            ' For example, a vertical frame width of 8 and a LeftFrame of 10 give a left thickness
            ' of 18.
            If Not IsNothing(FrameExtension.LeftFrame) Then

                leftThickness = _
                 SystemApplicableVerticalFrameWidth _
                     + FrameExtension.LeftFrame

            End If

            If Not IsNothing(FrameExtension.TopFrame) Then

                ' The top also adds the system caption height, so the glass covers the caption
                ' band as well as the frame. For example, a frame height of 8, a caption of 23 and
                ' a TopFrame of 5 give 36.
                topThickness = _
                  (SystemApplicableHorizontalFrameHeight _
                    + SystemApplicableCaptionHeight) _
                     + FrameExtension.TopFrame

            End If

            If Not IsNothing(FrameExtension.RightFrame) Then

                rightThickness = _
                SystemApplicableVerticalFrameWidth _
                    + FrameExtension.RightFrame

            End If


            If Not IsNothing(FrameExtension.BottomFrame) Then

                bottomThickness = _
                  SystemApplicableHorizontalFrameHeight _
                     + FrameExtension.BottomFrame
            End If

            ' Assigning fires the change callback, which writes the chrome's glass thickness and
            ' lays out the chrome grid again.
            ActualFrameThickness = _
              New Thickness(leftThickness, topThickness,
                            rightThickness, bottomThickness)

        End If
    End Sub

    ''' <summary>
    ''' Works in two modes. With Full, the top is only the system border, and the other sides match
    ''' the actual frame thickness, or the system border when the frame is also Full. Otherwise each
    ''' set side is its extension plus the system border for that axis; resizable modes use the
    ''' resize-border metrics and other modes use the fixed-frame ones. Unset sides stay 0.
    ''' </summary>
    Public Sub UpdateActualResizeBorderThickness()
        Dim leftBorder As Double = 0
        Dim rightBorder As Double = 0
        Dim topBorder As Double = 0
        Dim bottomBorder As Double = 0
        If ResizeBorderExtension.Equals(WindowFrameThickness.Full) Then
            ' Refreshed first because the branch below, for a frame that is not Full, copies three
            ' sides from ActualFrameThickness.
            UpdateActualFrameThickness()
            If ResizeMode = ResizeMode.CanResize _
                Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                topBorder = SystemParameters.ResizeFrameHorizontalBorderHeight
            Else
                topBorder = SystemParameters.FixedFrameHorizontalBorderHeight
            End If
            If FrameExtension.Equals(WindowFrameThickness.Full) Then
                If ResizeMode = ResizeMode.CanResize _
                    Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                    leftBorder = SystemParameters.ResizeFrameVerticalBorderWidth
                Else
                    leftBorder = SystemParameters.FixedFrameVerticalBorderWidth
                End If
                rightBorder = leftBorder
                bottomBorder = topBorder
            Else
                ' For example, an actual frame of (18, 36, 18, 8) gives a resize border of 18
                ' left, 18 right and 8 bottom, with the top at the system border height.
                leftBorder = ActualFrameThickness.Left
                rightBorder = ActualFrameThickness.Right
                bottomBorder = ActualFrameThickness.Bottom

            End If

        Else

            If Not IsNothing(ResizeBorderExtension.LeftFrame) Then
                If ResizeMode = ResizeMode.CanResize _
                        Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                    ' For example, a LeftFrame of 6 with a system resize border width of 4 gives
                    ' 10 for a resizable window.
                    leftBorder = ResizeBorderExtension.LeftFrame + SystemParameters.ResizeFrameVerticalBorderWidth
                Else
                    leftBorder = ResizeBorderExtension.LeftFrame + SystemParameters.FixedFrameVerticalBorderWidth
                End If

            End If
            If Not IsNothing(ResizeBorderExtension.TopFrame) Then
                If ResizeMode = ResizeMode.CanResize _
                    Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                    topBorder = ResizeBorderExtension.TopFrame + SystemParameters.ResizeFrameHorizontalBorderHeight
                Else
                    topBorder = ResizeBorderExtension.TopFrame + SystemParameters.FixedFrameHorizontalBorderHeight
                End If
            End If
            If Not IsNothing(ResizeBorderExtension.RightFrame) Then
                If ResizeMode = ResizeMode.CanResize _
                    Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                    rightBorder = ResizeBorderExtension.RightFrame + SystemParameters.ResizeFrameVerticalBorderWidth
                Else
                    rightBorder = ResizeBorderExtension.RightFrame + SystemParameters.FixedFrameVerticalBorderWidth
                End If
            End If
            If Not IsNothing(ResizeBorderExtension.BottomFrame) Then
                If ResizeMode = ResizeMode.CanResize _
                        Or ResizeMode = ResizeMode.CanResizeWithGrip Then
                    bottomBorder = ResizeBorderExtension.BottomFrame + SystemParameters.ResizeFrameHorizontalBorderHeight
                Else
                    bottomBorder = ResizeBorderExtension.BottomFrame + SystemParameters.FixedFrameHorizontalBorderHeight
                End If
            End If
        End If


        ' Assigning fires the callback that copies the value into the chrome's
        ' ResizeBorderThickness.
        ActualResizeBorderThickness = New Thickness(leftBorder, topBorder,
                        rightBorder, bottomBorder)
    End Sub

    ''' <summary>
    ''' With DefaultHeight, the caption is what remains of the top glass after the top resize
    ''' border. For example, a top frame of 36 and a top resize border of 4 give 32, and a negative
    ''' difference is clamped to 0. A Full frame or an unextended top falls back to the system
    ''' caption height, and any other CaptionHeight uses its Value directly.
    ''' </summary>
    Public Sub UpdateActualCaptionHeight()
        If Me.CaptionHeight.Equals(PresentationWindows.CaptionHeight.DefaultHeight) Then

            ' Both values are refreshed first, so this method gives current numbers when called on
            ' its own and not only from UpdateAllAeroProperties.
            UpdateActualResizeBorderThickness()
            UpdateActualFrameThickness()
            If FrameExtension.Equals(WindowFrameThickness.Full) _
                Or IsNothing(FrameExtension.TopFrame) Then
                ActualCaptionHeight = SystemParameters.CaptionHeight
            Else
                If ActualFrameThickness.Top - ActualResizeBorderThickness.Top > 0 Then
                    ActualCaptionHeight =
                        ActualFrameThickness.Top - ActualResizeBorderThickness.Top
                Else
                    ActualCaptionHeight = 0
                End If
            End If

        Else
            ' The value is not clamped or adjusted, so the chrome receives exactly this height.
            ActualCaptionHeight = CaptionHeight.Value
        End If

    End Sub

    ''' <summary>
    ''' Order matters: the resize border reads the frame thickness, and the caption height reads
    ''' both.
    ''' </summary>
    Public Sub UpdateAllAeroProperties()
        UpdateActualFrameThickness()
        UpdateActualResizeBorderThickness()
        UpdateActualCaptionHeight()
    End Sub

    ''' <summary>
    ''' Resizable modes use the resize-border metrics and other modes the fixed-frame ones, each
    ''' plus the system non-client frame; tool windows use the small caption height. The values
    ''' reflect ResizeMode and WindowStyle at the time of the call, and within this class that call
    ''' comes from the constructor.
    ''' </summary>
    Public Sub UpdateSystemApplicableProperties()
        If ResizeMode = ResizeMode.CanResize _
               Or ResizeMode = ResizeMode.CanResizeWithGrip Then
            SetValue(SystemApplicableHorizontalFrameHeightKey,
                     (SystemParameters.ResizeFrameHorizontalBorderHeight _
                      + SystemParameters.WindowNonClientFrameThickness.Bottom))
            SetValue(SystemApplicableVerticalFrameWidthKey,
                     (SystemParameters.ResizeFrameVerticalBorderWidth _
                      + SystemParameters.WindowNonClientFrameThickness.Left))
        Else
            SetValue(SystemApplicableHorizontalFrameHeightKey,
                     (SystemParameters.FixedFrameHorizontalBorderHeight _
                      + SystemParameters.WindowNonClientFrameThickness.Bottom))
            SetValue(SystemApplicableVerticalFrameWidthKey,
                     (SystemParameters.FixedFrameVerticalBorderWidth _
                      + SystemParameters.WindowNonClientFrameThickness.Left))
        End If
        If WindowStyle <> WindowStyle.ToolWindow Then
            SetValue(SystemApplicableCaptionHeightKey,
                              (SystemParameters.CaptionHeight))
        Else
            SetValue(SystemApplicableCaptionHeightKey,
                    (SystemParameters.SmallCaptionHeight))
        End If
    End Sub


    ''' <summary>
    ''' Builds a 3 by 3 layout of frame-sized columns and rows around a star-sized centre, so the
    ''' centre cell is the area inside the glass. For example, a frame of (18, 36, 18, 8) gives
    ''' columns 18, *, 18 and rows 36, *, 8.
    ''' </summary>
    Public Overridable Sub SetRowsAndColumns()

        Dim newChromeGridColumns(2) As GridLength
        newChromeGridColumns(0) = _
          New GridLength(ActualFrameThickness.Left)
        newChromeGridColumns(1) = _
          New GridLength(1, GridUnitType.Star)
        newChromeGridColumns(2) = _
          New GridLength(ActualFrameThickness.Right)


        Dim newChromeGridRows(2) As GridLength
        newChromeGridRows(0) = _
          New GridLength(ActualFrameThickness.Top)
        newChromeGridRows(1) = _
          New GridLength(1, GridUnitType.Star)
        newChromeGridRows(2) = _
          New GridLength(ActualFrameThickness.Bottom)


        ' A top of -1 is what a Full frame extension produces, and then the whole window is glass.
        ' The side columns shrink to 0, the first row takes all the space, and only the bottom row
        ' keeps the system frame height.
        If ActualFrameThickness.Top = -1 Then
            newChromeGridColumns(0) = New GridLength(0)
            newChromeGridColumns(1) = New GridLength(1, GridUnitType.Star)
            newChromeGridColumns(2) = New GridLength(0)
            newChromeGridRows(0) = New GridLength(1, GridUnitType.Star)
            newChromeGridRows(1) = New GridLength(0)
            newChromeGridRows(2) = New GridLength(SystemApplicableHorizontalFrameHeight)
        End If


        ' The definitions go to the grid found in the template, or to the initial detached grid if
        ' none has been found yet.
        PART_ChromeGrid.RowDefinitions.CopyFrom(newChromeGridRows)
        PART_ChromeGrid.ColumnDefinitions.CopyFrom(newChromeGridColumns)
    End Sub

    ''' <summary>
    ''' The content grid uses the fixed system sizes rather than the extensions: frame-width columns
    ''' around a star centre, and rows of frame height, caption height, star and frame height. For
    ''' example, a width of 8, a height of 8 and a caption of 23 start the content cell at (8, 31).
    ''' </summary>
    Public Overridable Sub SetContentLocation()

        PART_ContentGrid.ColumnDefinitions.CopyFrom _
                    ({New GridLength(SystemApplicableVerticalFrameWidth),
                     New GridLength(1, GridUnitType.Star),
                     New GridLength(SystemApplicableVerticalFrameWidth)})
        PART_ContentGrid.RowDefinitions.CopyFrom _
            ({New GridLength(SystemApplicableHorizontalFrameHeight),
             New GridLength(SystemApplicableCaptionHeight),
             New GridLength(1, GridUnitType.Star),
              New GridLength(SystemApplicableHorizontalFrameHeight)})


        UpdateCaptionButtonVisibilities()
    End Sub

    ''' <summary>
    ''' Visible whenever the basic frame is forced or composition is off; Collapsed only when glass
    ''' is available and not forced out.
    ''' </summary>
    Protected Sub SetBasicFrameVisibility()
        If AlwaysShowBasicFrame Then
            SetValue(BasicFrameVisibilityKey, Visibility.Visible)
        Else
            If WindowsApi.IsDesktopCompositionEnabled() Then
                SetValue(BasicFrameVisibilityKey, Visibility.Collapsed)
            Else
                SetValue(BasicFrameVisibilityKey, Visibility.Visible)
            End If
        End If
    End Sub
    Protected Overloads Overrides Function WndProc(ByVal hwnd As IntPtr,
      ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr,
      ByRef handled As Boolean) As Object

        ' WM_DWMCOMPOSITIONCHANGED
        If msg = &H31E Then
            ' A change in this visibility also reapplies the glass thickness through the key's
            ' callback. The caption buttons are not refreshed here.
            SetBasicFrameVisibility()
        End If

        Return MyBase.WndProc(hwnd,
           msg, wParam, lParam, handled)
    End Function
    Protected Overrides Sub OnContentChanged(oldContent As Object,
                                              newContent As Object)
        MyBase.OnContentChanged(oldContent, newContent)
        ' The chrome would otherwise take clicks in the caption band as caption drags. Marking the
        ' content hit-test visible lets it receive that input, but only the direct content is
        ' marked, and only when it is an input element.
        If TypeOf newContent Is IInputElement Then
            Shell.WindowChrome.SetIsHitTestVisibleInChrome _
          (CType(newContent, IInputElement), True)
        End If
    End Sub
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' In the designer the template is removed, so the method returns below and the designer
        ' shows the window without the chrome grids.
        If (DesignerProperties.GetIsInDesignMode(Me)) Then
            If Not IsNothing(Template) Then
                Template = Nothing
            End If
        End If
        If IsNothing(Template) Then
            Return
        End If
        ' A missing part, or one that is not a Grid, is ignored, and the previous grid stays in
        ' use; at first that is the initial detached grid.
        Dim element As Object = _
        Template.FindName("PART_ChromeGrid", Me)
        If TypeOf (element) Is Controls.Grid Then

            PART_ChromeGrid = element

            ' Laid out right away, because values computed in the constructor went to the initial
            ' detached grid.
            SetRowsAndColumns()

        End If
        element = Template.FindName("PART_ContentGrid", Me)

        If TypeOf (element) Is Controls.Grid Then

            PART_ContentGrid = element

            SetContentLocation()

        End If
    End Sub

    ''' <summary>
    ''' Restores SingleBorderWindow before throwing, so the window keeps that style while the caller
    ''' that set it gets the exception. The assignment raises this handler again, but then the check
    ''' passes and nothing is thrown.
    ''' </summary>
    Private Sub Me_WindowStyleChanged(sender As Object, e As EventArgs)
        If WindowStyle <> WindowStyle.SingleBorderWindow Then
            WindowStyle = WindowStyle.SingleBorderWindow
            Throw New Exception _
            ("WindowStyle of an AeroWindow derived type must be SingleBorderWindow")
        End If
    End Sub
End Class

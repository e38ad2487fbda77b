' Builds WPF window templates in code from FrameworkElementFactory trees rather than XAML. The
' frame is drawn from visual-style pieces. A caption row holds minimize, maximize, restore and
' close buttons wired to the system window commands, plus either the window's icon and title or
' custom caption content. One builder takes two flags, one choosing custom caption content and one
' adding a magnifier overlay, and the four read-only properties at the end each pass a fixed pair.
' Every binding uses TemplatedParent, so it resolves against the control the template is applied
' to, and the PART_ names let code find those elements afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Shell
Imports System.Windows.Shapes
Imports System.Windows.Data

Public Module Templates

    ''' <summary>
    ''' Assembles the tree bottom-up: each factory is configured, then appended to its parent, and
    ''' the chrome grid becomes the template's visual tree. Every call creates fresh bindings,
    ''' effects, triggers and factories, so no template object is shared between two results. The
    ''' value returned is a ControlTemplate even though the declared return type is Object.
    ''' </summary>
    Friend Function CreateNormalAeroWindowTemplate(ByVal titleBarContent As Boolean, ByVal magnify As Boolean) As Object

        ' One Binding instance is shared by all four frame pieces; WPF creates a separate binding
        ' expression for each target, so each piece follows the window's BasicFrameVisibility on
        ' its own.
        Dim tmp_WindowFrameVisibilityBinding As New Binding With {
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
                .Path = New PropertyPath(AeroWindow.BasicFrameVisibilityProperty)
            }

        ' Feeds the window's IsActive into IsActive on each frame piece, so the pieces follow the
        ' window's activation state.
        Dim tmp_WindowIsActiveBinding As New Binding With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(Window.IsActiveProperty)
        }

        ' Used for the background rectangle's Fill below, so that rectangle paints the window's
        ' Background.
        Dim tmp_BackgroundBinding As New Binding With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(AeroWindow.BackgroundProperty)
        }

        ' The frame layout assumes three rows and three columns. The top piece keeps the default
        ' row 0 and spans all columns, and the bottom piece takes row 2 with the same span. The
        ' side pieces sit in row 1, columns 0 and 2, which leaves row 1, column 1 for the
        ' background rectangle.
        Dim tmp_FrameTop As New FrameworkElementFactory(GetType(VisualStyleWindowElement))
        tmp_FrameTop.SetValue(Grid.ColumnSpanProperty, 3)
        tmp_FrameTop.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.WindowFrameTop)
        tmp_FrameTop.SetBinding(UIElement.VisibilityProperty, tmp_WindowFrameVisibilityBinding)
        tmp_FrameTop.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_WindowIsActiveBinding)

        Dim tmp_FrameBottom As New FrameworkElementFactory(GetType(VisualStyleWindowElement))
        tmp_FrameBottom.SetValue(Grid.ColumnSpanProperty, 3)
        tmp_FrameBottom.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.WindowFrameBottom)
        tmp_FrameBottom.SetValue(Grid.RowProperty, 2)
        tmp_FrameBottom.SetBinding(UIElement.VisibilityProperty, tmp_WindowFrameVisibilityBinding)
        tmp_FrameBottom.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_WindowIsActiveBinding)

        Dim tmp_FrameLeft As New FrameworkElementFactory(GetType(VisualStyleWindowElement))
        tmp_FrameLeft.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.WindowFrameLeft)
        tmp_FrameLeft.SetValue(Grid.RowProperty, 1)
        tmp_FrameLeft.SetValue(Grid.ColumnProperty, 0)
        tmp_FrameLeft.SetBinding(UIElement.VisibilityProperty, tmp_WindowFrameVisibilityBinding)
        tmp_FrameLeft.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_WindowIsActiveBinding)

        Dim tmp_FrameRight As New FrameworkElementFactory(GetType(VisualStyleWindowElement))
        tmp_FrameRight.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.WindowFrameRight)
        tmp_FrameRight.SetValue(Grid.RowProperty, 1)
        tmp_FrameRight.SetValue(Grid.ColumnProperty, 2)
        tmp_FrameRight.SetBinding(UIElement.VisibilityProperty, tmp_WindowFrameVisibilityBinding)
        tmp_FrameRight.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_WindowIsActiveBinding)

        ' Placed at row 2, column 1 of the content grid, which is below the row where the caption
        ' panel starts.
        Dim tmp_ContentPresenter As New FrameworkElementFactory(GetType(ContentPresenter))
        tmp_ContentPresenter.SetValue(Grid.RowProperty, 2)
        tmp_ContentPresenter.SetValue(Grid.ColumnProperty, 1)
        tmp_ContentPresenter.SetBinding(ContentPresenter.ContentProperty, New Binding With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(ContentControl.ContentProperty)
        })

        ' Spans four rows and three columns, so it covers the whole chrome grid rather than one
        ' cell and lays the caption and content over the frame area. The PART_ContentGrid name
        ' lets it be found once the template is applied.
        Dim tmp_ContentGrid As New FrameworkElementFactory(GetType(Grid))
        tmp_ContentGrid.Name = "PART_ContentGrid"
        tmp_ContentGrid.SetValue(Grid.ClipToBoundsProperty, False)
        tmp_ContentGrid.SetValue(Grid.RowSpanProperty, 4)
        tmp_ContentGrid.SetValue(Grid.ColumnSpanProperty, 3)
        tmp_ContentGrid.AppendChild(tmp_ContentPresenter)
        ' ShadowDepth 0 places the shadow directly under the text with no offset, so with a white
        ' colour it shows as a light glow around the title glyphs.
        Dim tmp_Shadow As New DropShadowEffect With
            {
                .ShadowDepth = 0,
                .Color = Colors.White
            }

        Dim tmp_SmallShadow As New DropShadowEffect With
            {
                .ShadowDepth = 1,
                .Opacity = 0.8
            }

        ' These two trigger objects are added to all four caption button templates below, so a
        ' change to either one affects every caption button.
        Dim tmp_MouseOverTrigger As New Trigger() With
           {
               .Property = UIElement.IsMouseOverProperty,
               .Value = True
           }

        Dim tmp_PressedTrigger As New Trigger() With
            {
                .Property = ButtonBase.IsPressedProperty,
                .Value = True
            }

        ' The setter targets the element by the name "VisualStylePiece", so each button
        ' template's VisualTree.Name must stay exactly that string. Renaming one side stops
        ' the hover and pressed looks. The pressed trigger is added after the mouse-over trigger,
        ' so while a button is both hovered and pressed the Pressed state wins, because later
        ' triggers take precedence.
        tmp_MouseOverTrigger.Setters.Add(New Setter(VisualStyleWindowElement.VisualStateProperty, ButtonVisualState.Hot, "VisualStylePiece"))
        tmp_PressedTrigger.Setters.Add(New Setter(VisualStyleWindowElement.VisualStateProperty, ButtonVisualState.Pressed, "VisualStylePiece"))

        ' Inside the button templates the templated parent is the Button, not the window. This
        ' binding therefore feeds each button's own IsEnabled into IsActive on its visual-style
        ' piece, so a disabled button is drawn inactive.
        Dim tmp_IsEnabledBinding As New Binding With {
          .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
          .Path = New PropertyPath(UIElement.IsEnabledProperty)
      }

        ' Each caption button template is a single VisualStyleWindowElement, named for the
        ' triggers and inset by a margin of 2. The four templates differ only in the
        ' VisualStylePiece they draw.
        Dim tmp_CloseButtonTemplate As New ControlTemplate(GetType(Button)) With {
                                  .VisualTree = New FrameworkElementFactory(GetType(VisualStyleWindowElement))
                              }
        tmp_CloseButtonTemplate.VisualTree.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.CloseButton)
        tmp_CloseButtonTemplate.VisualTree.Name = "VisualStylePiece"
        tmp_CloseButtonTemplate.VisualTree.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
        tmp_CloseButtonTemplate.Triggers.Add(tmp_MouseOverTrigger)
        tmp_CloseButtonTemplate.Triggers.Add(tmp_PressedTrigger)
        tmp_CloseButtonTemplate.VisualTree.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_IsEnabledBinding)

        Dim tmp_MaximizeButtonTemplate As New ControlTemplate(GetType(Button)) With {
                                  .VisualTree = New FrameworkElementFactory(GetType(VisualStyleWindowElement))
                              }
        tmp_MaximizeButtonTemplate.VisualTree.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.MaximizeButton)
        tmp_MaximizeButtonTemplate.VisualTree.Name = "VisualStylePiece"
        tmp_MaximizeButtonTemplate.VisualTree.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
        tmp_MaximizeButtonTemplate.Triggers.Add(tmp_MouseOverTrigger)
        tmp_MaximizeButtonTemplate.Triggers.Add(tmp_PressedTrigger)
        tmp_MaximizeButtonTemplate.VisualTree.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_IsEnabledBinding)

        ' Restore and maximize each get their own template and button. Which of the two appears is
        ' left to the visibility bindings on their buttons.
        Dim tmp_RestoreButtonTemplate As New ControlTemplate(GetType(Button)) With {
                                  .VisualTree = New FrameworkElementFactory(GetType(VisualStyleWindowElement))
                              }
        tmp_RestoreButtonTemplate.VisualTree.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.RestoreButton)
        tmp_RestoreButtonTemplate.VisualTree.Name = "VisualStylePiece"
        tmp_RestoreButtonTemplate.VisualTree.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
        tmp_RestoreButtonTemplate.Triggers.Add(tmp_MouseOverTrigger)
        tmp_RestoreButtonTemplate.Triggers.Add(tmp_PressedTrigger)
        tmp_RestoreButtonTemplate.VisualTree.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_IsEnabledBinding)

        Dim tmp_MinimizeButtonTemplate As New ControlTemplate(GetType(Button)) With {
                                  .VisualTree = New FrameworkElementFactory(GetType(VisualStyleWindowElement))
                              }
        tmp_MinimizeButtonTemplate.VisualTree.SetValue(VisualStyleWindowElement.ElementProperty, VisualStylePiece.MinimizeButton)
        tmp_MinimizeButtonTemplate.VisualTree.Name = "VisualStylePiece"
        tmp_MinimizeButtonTemplate.VisualTree.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
        tmp_MinimizeButtonTemplate.Triggers.Add(tmp_MouseOverTrigger)
        tmp_MinimizeButtonTemplate.Triggers.Add(tmp_PressedTrigger)
        tmp_MinimizeButtonTemplate.VisualTree.SetBinding(VisualStyleWindowElement.IsActiveProperty, tmp_IsEnabledBinding)


        ' Every caption button follows the same recipe: system caption size, overlapping margin,
        ' docked right, hit-testable in the chrome, a system command and its own template.
        Dim tmp_CloseButton As New FrameworkElementFactory(GetType(Button))

        ' SetResourceReference makes the size a dynamic resource, so the buttons resize if the
        ' system caption button metrics change while the window is open.
        tmp_CloseButton.SetResourceReference(FrameworkElement.WidthProperty, SystemParameters.WindowCaptionButtonWidthKey)
        tmp_CloseButton.SetResourceReference(FrameworkElement.HeightProperty, SystemParameters.WindowCaptionButtonHeightKey)
        ' Negative left and right margins make neighbours overlap: two adjacent buttons each give
        ' up 1 unit, so their edges overlap by 2. The top margin of -1 lifts the button by 1, and
        ' the bottom margin of 1 leaves 1 unit below it.
        tmp_CloseButton.SetValue(FrameworkElement.MarginProperty, New Thickness(-1, -1, -1, 1))
        tmp_CloseButton.SetValue(DockPanel.DockProperty, Dock.Right)
        ' Without IsHitTestVisibleInChrome, WindowChrome treats this area as caption, and clicks
        ' would go to window dragging instead of reaching the button.
        tmp_CloseButton.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
        ' SystemCommands exposes routed commands with no built-in handler. Unless a CommandBinding
        ' on the route can execute the command, WPF disables the button, and through
        ' tmp_IsEnabledBinding its piece is then drawn inactive.
        tmp_CloseButton.SetValue(ButtonBase.CommandProperty, SystemCommands.CloseWindowCommand)
        tmp_CloseButton.SetValue(Control.TemplateProperty, tmp_CloseButtonTemplate)
        tmp_CloseButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)
        ' Visibility follows the window's CloseButtonVisibility, so the window controls at run
        ' time whether this button appears.
        tmp_CloseButton.SetBinding(UIElement.VisibilityProperty, New Binding() With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(AeroWindow.CloseButtonVisibilityProperty)
        })

        Dim tmp_MaximizeButton As New FrameworkElementFactory(GetType(Button))
        tmp_MaximizeButton.SetResourceReference(FrameworkElement.WidthProperty, SystemParameters.WindowCaptionButtonWidthKey)
        tmp_MaximizeButton.SetResourceReference(FrameworkElement.HeightProperty, SystemParameters.WindowCaptionButtonHeightKey)
        tmp_MaximizeButton.SetValue(FrameworkElement.MarginProperty, New Thickness(-1, -1, -1, 1))
        tmp_MaximizeButton.SetValue(DockPanel.DockProperty, Dock.Right)
        tmp_MaximizeButton.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
        tmp_MaximizeButton.SetValue(ButtonBase.CommandProperty, SystemCommands.MaximizeWindowCommand)
        tmp_MaximizeButton.SetValue(Control.TemplateProperty, tmp_MaximizeButtonTemplate)
        tmp_MaximizeButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)
        tmp_MaximizeButton.SetBinding(UIElement.VisibilityProperty, New Binding() With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(AeroWindow.MaximizeButtonVisibilityProperty)
        })

        Dim tmp_RestoreButton As New FrameworkElementFactory(GetType(Button))
        tmp_RestoreButton.SetResourceReference(FrameworkElement.WidthProperty, SystemParameters.WindowCaptionButtonWidthKey)
        tmp_RestoreButton.SetResourceReference(FrameworkElement.HeightProperty, SystemParameters.WindowCaptionButtonHeightKey)
        tmp_RestoreButton.SetValue(FrameworkElement.MarginProperty, New Thickness(-1, -1, -1, 1))
        tmp_RestoreButton.SetValue(DockPanel.DockProperty, Dock.Right)
        tmp_RestoreButton.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
        tmp_RestoreButton.SetValue(ButtonBase.CommandProperty, SystemCommands.RestoreWindowCommand)
        tmp_RestoreButton.SetValue(Control.TemplateProperty, tmp_RestoreButtonTemplate)
        tmp_RestoreButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)
        tmp_RestoreButton.SetBinding(UIElement.VisibilityProperty, New Binding() With {
           .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
           .Path = New PropertyPath(AeroWindow.RestoreButtonVisibilityProperty)
       })

        Dim tmp_MinimizeButton As New FrameworkElementFactory(GetType(Button))
        tmp_MinimizeButton.SetResourceReference(FrameworkElement.WidthProperty, SystemParameters.WindowCaptionButtonWidthKey)
        tmp_MinimizeButton.SetResourceReference(FrameworkElement.HeightProperty, SystemParameters.WindowCaptionButtonHeightKey)
        tmp_MinimizeButton.SetValue(FrameworkElement.MarginProperty, New Thickness(-1, -1, -1, 1))
        tmp_MinimizeButton.SetValue(DockPanel.DockProperty, Dock.Right)
        tmp_MinimizeButton.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
        tmp_MinimizeButton.SetValue(ButtonBase.CommandProperty, SystemCommands.MinimizeWindowCommand)
        tmp_MinimizeButton.SetValue(Control.TemplateProperty, tmp_MinimizeButtonTemplate)
        tmp_MinimizeButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)
        tmp_MinimizeButton.SetBinding(UIElement.VisibilityProperty, New Binding() With {
        .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
        .Path = New PropertyPath(AeroWindow.MinimizeButtonVisibilityProperty)
    })

        Dim tmp_TitleBarContentBind As New Binding() With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
            .Path = New PropertyPath(AeroWindow.TitleBarContentProperty)
        }

        ' Custom caption content goes into a ContentControl that is hit-testable in the chrome, so
        ' interactive content placed there receives input rather than acting as the drag area.
        Dim tmp_TitleBarContent As New FrameworkElementFactory(GetType(ContentControl))
        tmp_TitleBarContent.SetBinding(ContentControl.ContentProperty, tmp_TitleBarContentBind)
        tmp_TitleBarContent.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
        tmp_TitleBarContent.SetValue(UIElement.ClipToBoundsProperty, False)

        'Caption
        Dim tmp_CaptionDockPanel As New FrameworkElementFactory(GetType(DockPanel))
        ' The caption panel sits in column 1 of the content grid, starting at row 1 and spanning
        ' two rows. That span shares row 2 with the content presenter.
        tmp_CaptionDockPanel.SetValue(Grid.ColumnProperty, 1)
        tmp_CaptionDockPanel.SetValue(Grid.RowProperty, 1)
        tmp_CaptionDockPanel.SetValue(Grid.RowSpanProperty, 2)
        tmp_CaptionDockPanel.SetValue(UIElement.ClipToBoundsProperty, False)
        tmp_CaptionDockPanel.SetValue(FrameworkElement.MarginProperty, New Thickness(1))
        ' DockPanel places right-docked children from the right edge inward in the order they are
        ' appended. Close therefore ends up rightmost, followed by Maximize, Restore and Minimize,
        ' and changing this order reorders the buttons on screen.
        tmp_CaptionDockPanel.AppendChild(tmp_CloseButton)
        tmp_CaptionDockPanel.AppendChild(tmp_MaximizeButton)
        tmp_CaptionDockPanel.AppendChild(tmp_RestoreButton)
        tmp_CaptionDockPanel.AppendChild(tmp_MinimizeButton)

        ' Exactly one caption layout is appended, and in both cases it comes after the buttons.
        ' Because LastChildFill defaults to true, the last child appended fills the space the
        ' buttons leave.
        If titleBarContent Then
            tmp_CaptionDockPanel.AppendChild(tmp_TitleBarContent)
        Else
            ' A bare ContentPresenter template gives the icon button no button chrome. The
            ' presenter shows the button's Content, which is the image appended below.
            Dim tmp_IconButtonTemplate As New ControlTemplate(GetType(Button)) With {
                    .VisualTree = New FrameworkElementFactory(GetType(ContentPresenter))
                }
            Dim tmp_Icon As New FrameworkElementFactory(GetType(Controls.Image))
            tmp_Icon.SetValue(FrameworkElement.WidthProperty, 16.0)
            tmp_Icon.SetValue(FrameworkElement.HeightProperty, 16.0)
            ' This Image belongs to the window template's tree, so TemplatedParent here is the
            ' window and Source follows the window's Icon.
            tmp_Icon.SetBinding(Controls.Image.SourceProperty, New Binding() With {
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
                .Path = New PropertyPath(Window.IconProperty)
                })

            Dim tmp_IconButton As New FrameworkElementFactory(GetType(Button))
            tmp_IconButton.SetValue(DockPanel.DockProperty, Dock.Left)
            tmp_IconButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            tmp_IconButton.SetValue(WindowChrome.IsHitTestVisibleInChromeProperty, True)
            tmp_IconButton.SetValue(FrameworkElement.WidthProperty, 16.0)
            tmp_IconButton.SetValue(FrameworkElement.HeightProperty, 16.0)
            ' ClickMode.Press fires the command on mouse down rather than on release, so the
            ' system menu opens as soon as the icon is pressed.
            tmp_IconButton.SetValue(ButtonBase.ClickModeProperty, ClickMode.Press)
            tmp_IconButton.SetValue(Control.TemplateProperty, tmp_IconButtonTemplate)
            ' The routed-command rule of the caption buttons applies here too: without a
            ' CommandBinding that handles it, the icon button is disabled.
            tmp_IconButton.SetValue(ButtonBase.CommandProperty, SystemCommands.ShowSystemMenuCommand)
            ' This VerticalAlignment replaces the Center set a few lines above, because the
            ' factory keeps the last value set; the icon therefore sits at the top.
            tmp_IconButton.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)
            tmp_IconButton.AppendChild(tmp_Icon)


            Dim tmp_Title As New FrameworkElementFactory(GetType(TextBlock))
            tmp_Title.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            tmp_Title.SetBinding(TextBlock.TextProperty, New Binding() With {
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent),
                .Path = New PropertyPath(Window.TitleProperty)
                })
            tmp_Title.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
            tmp_Title.SetValue(UIElement.EffectProperty, tmp_Shadow)
            ' Here too the later Top replaces the earlier Center. Horizontally, the title is
            ' centred in the space it fills.
            tmp_Title.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top)

            ' The icon is docked left before the title is appended, so the title, as the last
            ' child, fills only the gap between the icon and the caption buttons.
            tmp_CaptionDockPanel.AppendChild(tmp_IconButton)
            tmp_CaptionDockPanel.AppendChild(tmp_Title)
        End If

        ' Appended after the content presenter, so where the two overlap the caption panel draws
        ' on top and is hit-tested first.
        tmp_ContentGrid.AppendChild(tmp_CaptionDockPanel)

        ' Occupies row 1, column 1 of the chrome grid, the middle cell ringed by the frame pieces.
        ' It is appended first, so everything else draws over it.
        Dim tmp_BackgroundRectangle As New FrameworkElementFactory(GetType(Shapes.Rectangle))
        tmp_BackgroundRectangle.SetValue(Grid.RowProperty, 1)
        tmp_BackgroundRectangle.SetValue(Grid.ColumnProperty, 1)
        tmp_BackgroundRectangle.SetBinding(Shape.FillProperty, tmp_BackgroundBinding)

        'Magnifier
        Dim tmp_MagnifierSurface As New FrameworkElementFactory(GetType(Shapes.Rectangle))
        ' The magnifier is a named rectangle inside two bordered layers inside a named
        ' ContentControl. The PART_ names let code locate the surface and the container after the
        ' template is applied.
        tmp_MagnifierSurface.Name = "PART_MagnifierSurface"

        Dim tmp_MagnifierInnerBorder As New FrameworkElementFactory(GetType(Border))
        tmp_MagnifierInnerBorder.SetValue(Border.BackgroundProperty, Media.Brushes.White)
        tmp_MagnifierInnerBorder.SetValue(UIElement.ClipToBoundsProperty, True)
        tmp_MagnifierInnerBorder.SetValue(Border.CornerRadiusProperty, New CornerRadius(6))
        ' SystemParameters.WindowGlassBrush is read once, when the template is built, and stored
        ' as a fixed value. Unlike the resource-referenced button sizes, it does not follow later
        ' changes to the glass colour.
        tmp_MagnifierInnerBorder.SetValue(Border.BorderBrushProperty, SystemParameters.WindowGlassBrush)
        tmp_MagnifierInnerBorder.SetValue(Border.BorderThicknessProperty, New Thickness(3))
        tmp_MagnifierInnerBorder.AppendChild(tmp_MagnifierSurface)

        ' A 1-unit black line with corner radius 8 surrounds the inner border's 3-unit
        ' glass-coloured ring with radius 6. ClipToBounds clips each border's contents to its
        ' rectangular bounds.
        Dim tmp_MagnifierOuterBorder As New FrameworkElementFactory(GetType(Border))
        tmp_MagnifierOuterBorder.SetValue(Border.BackgroundProperty, Media.Brushes.Transparent)
        tmp_MagnifierOuterBorder.SetValue(UIElement.ClipToBoundsProperty, True)
        tmp_MagnifierOuterBorder.SetValue(Border.CornerRadiusProperty, New CornerRadius(8))
        tmp_MagnifierOuterBorder.SetValue(Border.BorderThicknessProperty, New Thickness(1))
        tmp_MagnifierOuterBorder.SetValue(Border.BorderBrushProperty, Media.Brushes.Black)
        tmp_MagnifierOuterBorder.AppendChild(tmp_MagnifierInnerBorder)

        ' Appending a child to a ContentControl factory makes that child the control's content.
        Dim tmp_MagnifierContainer As New FrameworkElementFactory(GetType(ContentControl))
        tmp_MagnifierContainer.Name = "PART_MagnifierContainer"
        tmp_MagnifierContainer.SetValue(Control.BackgroundProperty, Media.Brushes.White)
        tmp_MagnifierContainer.AppendChild(tmp_MagnifierOuterBorder)


        ''''''''''''''''''''''''''''''''''''''''''
        ''''''''' Chrome
        ''''''''''''''''''''''''''''''''''''''''''''''''''


        Dim tmp_ChromeGrid As New FrameworkElementFactory(GetType(Grid))
        tmp_ChromeGrid.SetBinding(Shape.FillProperty, tmp_BackgroundBinding)
        ' No row or column definitions are added to this grid or to the content grid here. The
        ' Row, Column and span values set above only separate the pieces once such definitions
        ' exist, because WPF puts an index past the last definition into the last row or column.
        tmp_ChromeGrid.Name = "PART_ChromeGrid"
        ' Append order sets drawing order among children with equal ZIndex: the background goes
        ' first, then the four frame pieces, then the content grid on top.
        tmp_ChromeGrid.AppendChild(tmp_BackgroundRectangle)
        tmp_ChromeGrid.AppendChild(tmp_FrameLeft)
        tmp_ChromeGrid.AppendChild(tmp_FrameTop)
        tmp_ChromeGrid.AppendChild(tmp_FrameRight)
        tmp_ChromeGrid.AppendChild(tmp_FrameBottom)
        tmp_ChromeGrid.AppendChild(tmp_ContentGrid)
        ' When requested, the magnifier container is appended last, so it draws above the content
        ' and the caption. It has no row or column set, so it sits at row 0, column 0 with no
        ' span.
        If magnify Then
            tmp_ChromeGrid.AppendChild(tmp_MagnifierContainer)
        End If

        ' Created without a TargetType, so the TemplatedParent bindings resolve against whatever
        ' control the template is assigned to.
        Dim tmp_ResultControlTemplate As New ControlTemplate
        tmp_ResultControlTemplate.VisualTree = tmp_ChromeGrid

        Return tmp_ResultControlTemplate
    End Function

    ''' <summary>
    ''' Each read of this getter runs the builder again and returns a new template, so two reads
    ''' never give the same instance. This one has the icon and title and no magnifier.
    ''' </summary>
    Public ReadOnly Property AeroWindowNormalTemplate As ControlTemplate
        Get
            Return CreateNormalAeroWindowTemplate(False, False)
        End Get
    End Property

    ''' <summary>
    ''' Uses the window's TitleBarContent in place of the icon and title, with no magnifier, and is
    ''' rebuilt on each read.
    ''' </summary>
    Public ReadOnly Property AeroWindowTitleBarContentTemplate As ControlTemplate
        Get
            Return CreateNormalAeroWindowTemplate(True, False)
        End Get
    End Property

    ''' <summary>
    ''' Has the icon and title plus the magnifier overlay.
    ''' </summary>
    Public ReadOnly Property MagnifyWindowNormalTemplate As ControlTemplate
        Get
            Return CreateNormalAeroWindowTemplate(False, True)
        End Get
    End Property

    ''' <summary>
    ''' Has custom caption content plus the magnifier overlay, and, like the other properties, is
    ''' rebuilt on every read.
    ''' </summary>
    Public ReadOnly Property MagnifyWindowTitleBarContentTemplate As ControlTemplate
        Get
            Return CreateNormalAeroWindowTemplate(True, True)
        End Get
    End Property

End Module

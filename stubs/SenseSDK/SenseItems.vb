' Stand-in for the item types of StedySoft.SenseSDK that a SenseListControl shows. Each item is a
' control of its own: a mouse click (or PerformClick, which takes the same path) makes it the list's
' FocusedItem, then does the item's work: raise OnClick, toggle Status, open Children, or focus the
' item's Editor.
Imports System.Drawing
Imports System.Windows.Forms

Namespace StedySoft.SenseSDK

    Public Enum ItemStatus
        [On] = 0
        Checked = 0
        Check = 0
        Off = 1
        Unchecked = 1
        Uncheck = 1
    End Enum

    Public Enum SenseTexboxLayoutStyle
        SingleLine
        MultiLineOneButton
    End Enum

    ''' <summary>A time of day; values outside a day wrap round, so Time(1, -45) is 0:15.</summary>
    Public Class Time
        Private ReadOnly _minutes As Integer

        Public Sub New(hour As Integer, minute As Integer)
            _minutes = ((hour * 60 + minute) Mod 1440 + 1440) Mod 1440
        End Sub

        Public ReadOnly Property Hour As Integer
            Get
                Return _minutes \ 60
            End Get
        End Property

        Public ReadOnly Property Minute As Integer
            Get
                Return _minutes Mod 60
            End Get
        End Property

        ''' <summary>Set by ConvertTo24HrFormat: shown as 13:05 rather than 1:05 PM.</summary>
        Public Property Is24HrFormat As Boolean

        Public Sub ConvertTo24HrFormat()
            Is24HrFormat = True
        End Sub

        Public Overrides Function ToString() As String
            If Is24HrFormat Then Return String.Format("{0:00}:{1:00}", Hour, Minute)
            Return String.Format("{0}:{1:00} {2}", If(Hour Mod 12 = 0, 12, Hour Mod 12), Minute, If(Hour < 12, "AM", "PM"))
        End Function
    End Class

    ''' <summary>What all items share: name, place in a list, children, two lines of text.</summary>
    Public MustInherit Class SenseListItem
        Inherits Control
        Implements SenseListControl.ISenseListItem

        Friend Level As SenseItemCollection
        Private _children As SenseItemCollection
        Private _primary As String = "", _secondary As String = ""
        Private _visible As Boolean = True, _enabled As Boolean = True, _pressed As Boolean

        Protected Sub New(name As String, height As Integer)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
            MyBase.Name = name
            Me.Height = height
            BackColor = Color.White
        End Sub

        Private ReadOnly Property ItemName As String Implements SenseListControl.ISenseListItem.Name
            Get
                Return Name
            End Get
        End Property

        ''' <summary>Position in the level it was added to (set on adding); -1 while in none.</summary>
        Public Property Index As Integer = -1 Implements SenseListControl.ISenseListItem.Index

        Public ReadOnly Property Children As SenseItemCollection Implements SenseListControl.ISenseListItem.Children
            Get
                If _children Is Nothing Then _children = New SenseItemCollection(Nothing, Me)
                Return _children
            End Get
        End Property

        Public Property PrimaryText As String
            Get
                Return _primary
            End Get
            Set(value As String)
                _primary = If(value, "") : Invalidate()
            End Set
        End Property

        Public Property SecondaryText As String
            Get
                Return _secondary
            End Get
            Set(value As String)
                _secondary = If(value, "") : Invalidate()
            End Set
        End Property

        ''' <summary>Draws a stronger line under the item.</summary>
        Public Property ShowSeparator As Boolean
        ''' <summary>Highlights the item while the mouse button is down on it.</summary>
        Public Property ButtonAnimation As Boolean

        ''' <summary>Whether the list shows the item (apart from whether the list itself shows).</summary>
        Public Shadows Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : MyBase.Visible = value
                If Parent IsNot Nothing Then Parent.PerformLayout()
            End Set
        End Property

        ''' <summary>Whether the item takes clicks (apart from whether the list does).</summary>
        Public Shadows Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : MyBase.Enabled = value : Invalidate()
            End Set
        End Property

        Protected ReadOnly Property List As SenseListControl
            Get
                Return If(Level Is Nothing, Nothing, Level.List)
            End Get
        End Property

        ''' <summary>Height the list gives the item at this width.</summary>
        Friend Overridable Function RowHeight(width As Integer) As Integer
            Return Height
        End Function

        ''' <summary>Clicks the item as the mouse does (nothing happens while it is disabled or hidden).</summary>
        Public Sub PerformClick()
            If _enabled AndAlso _visible Then OnClick(EventArgs.Empty)
        End Sub

        ''' <summary>As on the phone, where a tap is over when its work runs, the item lets go of the
        ''' mouse first: a window the work shows (a message box) takes clicks meanwhile.</summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            Capture = False
            MyBase.OnClick(e)
            If List IsNot Nothing Then List.FocusedItem = Me
            ItemClicked()
        End Sub

        Protected Overridable Sub ItemClicked()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            _pressed = True : Invalidate()
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            _pressed = False : Invalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        ''' <summary>Width kept free at the right for a mark or an editor.</summary>
        Protected Overridable ReadOnly Property SideWidth As Integer
            Get
                Return 0
            End Get
        End Property

        Protected ReadOnly Property TextColor As Color
            Get
                Return If(_enabled, ForeColor, SystemColors.GrayText)
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.Clear(If(_pressed AndAlso ButtonAnimation, Color.LightSteelBlue, BackColor))
            PaintText(g, New Rectangle(6, 0, Math.Max(0, Width - 12 - SideWidth), Height))
            PaintSide(g, New Rectangle(Width - 6 - SideWidth, 0, SideWidth, Height))
            g.DrawLine(If(ShowSeparator, Pens.Gray, Pens.Gainsboro), 0, Height - 1, Width, Height - 1)
        End Sub

        ''' <summary>Primary text, with the secondary text in a smaller grey line below it.</summary>
        Protected Overridable Sub PaintText(g As Graphics, r As Rectangle)
            Const flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.WordBreak
            If _secondary = "" Then
                TextRenderer.DrawText(g, _primary, Font, r, TextColor, flags)
            Else
                Dim half As Integer = r.Height \ 2
                TextRenderer.DrawText(g, _primary, Font, New Rectangle(r.X, r.Y, r.Width, half), TextColor, flags)
                Using f As New Font(Font.FontFamily, Font.Size * 0.85F)
                    TextRenderer.DrawText(g, _secondary, f, New Rectangle(r.X, r.Y + half, r.Width, r.Height - half), SystemColors.GrayText, flags)
                End Using
            End If
        End Sub

        Protected Overridable Sub PaintSide(g As Graphics, r As Rectangle)
        End Sub
    End Class

    ''' <summary>A row with two lines of text that raises OnClick.</summary>
    Public Class SensePanelItem
        Inherits SenseListItem

        Public Shadows Event OnClick(Sender As Object)

        Public Sub New(Optional name As String = "")
            MyBase.New(name, 40)
        End Sub

        Protected Overrides Sub ItemClicked()
            RaiseEvent OnClick(Me)
        End Sub
    End Class

    ''' <summary>A push button showing its Text that raises OnClick.</summary>
    Public Class SensePanelButtonItem
        Inherits SenseListItem

        Public Shadows Event OnClick(Sender As Object)

        Public Sub New(Optional name As String = "")
            MyBase.New(name, 40)
        End Sub

        Protected Overrides Sub ItemClicked()
            RaiseEvent OnClick(Me)
        End Sub

        Protected Overrides Sub PaintText(g As Graphics, r As Rectangle)
            Dim b As New Rectangle(r.X, r.Y + 3, r.Width, Math.Max(0, r.Height - 7))
            ControlPaint.DrawButton(g, b, If(Enabled, ButtonState.Normal, ButtonState.Inactive))
            TextRenderer.DrawText(g, Text, Font, b, TextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

    ''' <summary>A section title (its Text); a click does nothing.</summary>
    Public Class SensePanelDividerItem
        Inherits SenseListItem

        Public Sub New(Optional name As String = "", Optional text As String = "")
            MyBase.New(name, 24)
            Me.Text = text
            BackColor = Color.Gainsboro
        End Sub

        Protected Overrides Sub PaintText(g As Graphics, r As Rectangle)
            Using f As New Font(Font, FontStyle.Bold)
                TextRenderer.DrawText(g, Text, f, r, TextColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End Using
        End Sub
    End Class

    ''' <summary>A click opens its Children in place of the list (SenseListControl.ShowChildren).</summary>
    Public Class SensePanelMoreItem
        Inherits SenseListItem

        Public Sub New(Optional name As String = "")
            MyBase.New(name, 40)
        End Sub

        Protected Overrides Sub ItemClicked()
            If List IsNot Nothing Then List.ShowChildren()
        End Sub

        Protected Overrides ReadOnly Property SideWidth As Integer
            Get
                Return 16
            End Get
        End Property

        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            TextRenderer.DrawText(g, ">", Font, r, TextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

    ''' <summary>An item with a Status; a click toggles it. OnStatusChanged is raised whenever Status
    ''' changes, by a click or by code.</summary>
    Public MustInherit Class SenseStatusItem
        Inherits SenseListItem

        Private _status As ItemStatus = ItemStatus.Off

        Public Event OnStatusChanged(Sender As Object, Status As ItemStatus)

        Protected Sub New(name As String)
            MyBase.New(name, 40)
        End Sub

        Public Overridable Property Status As ItemStatus
            Get
                Return _status
            End Get
            Set(value As ItemStatus)
                If value = _status Then Return
                _status = value
                Invalidate()
                RaiseEvent OnStatusChanged(Me, value)
            End Set
        End Property

        Protected Overrides Sub ItemClicked()
            Status = If(_status = ItemStatus.On, ItemStatus.Off, ItemStatus.On)
        End Sub

        Protected Overrides ReadOnly Property SideWidth As Integer
            Get
                Return 40
            End Get
        End Property

        Protected ReadOnly Property Mark As ButtonState
            Get
                Return If(_status = ItemStatus.On, ButtonState.Checked, ButtonState.Normal)
            End Get
        End Property
    End Class

    Public Class SensePanelOnOffItem
        Inherits SenseStatusItem

        Public Sub New(Optional name As String = "")
            MyBase.New(name)
        End Sub

        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            Dim b As New Rectangle(r.X, r.Y + r.Height \ 2 - 10, r.Width, 20)
            Dim isOn As Boolean = (Status = ItemStatus.On)
            Using br As New SolidBrush(If(isOn, Color.ForestGreen, Color.DarkGray))
                g.FillRectangle(br, b)
            End Using
            TextRenderer.DrawText(g, If(isOn, "ON", "OFF"), Font, b, Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub
    End Class

    Public Class SensePanelCheckboxItem
        Inherits SenseStatusItem

        Public Sub New(Optional name As String = "")
            MyBase.New(name)
        End Sub

        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            ControlPaint.DrawCheckBox(g, r.Right - 20, r.Y + r.Height \ 2 - 8, 16, 16, Mark)
        End Sub
    End Class

    ''' <summary>A choice of a group: a click checks it; checking it (by click or code) first unchecks
    ''' the other radio items with the same GroupName in the same level.</summary>
    Public Class SensePanelRadioItem
        Inherits SenseStatusItem

        Public Property GroupName As String = ""

        Public Sub New(Optional name As String = "")
            MyBase.New(name)
        End Sub

        Public Overrides Property Status As ItemStatus
            Get
                Return MyBase.Status
            End Get
            Set(value As ItemStatus)
                If value = ItemStatus.On AndAlso Level IsNot Nothing Then
                    For Each it As SenseListItem In Level
                        Dim r As SensePanelRadioItem = TryCast(it, SensePanelRadioItem)
                        If r IsNot Nothing AndAlso r IsNot Me AndAlso r.GroupName = GroupName Then r.Status = ItemStatus.Off
                    Next
                End If
                MyBase.Status = value
            End Set
        End Property

        Protected Overrides Sub ItemClicked()
            Status = ItemStatus.On
        End Sub

        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            ControlPaint.DrawRadioButton(g, r.Right - 20, r.Y + r.Height \ 2 - 8, 16, 16, Mark)
        End Sub
    End Class

    ''' <summary>An item with an editor control at its right (Editor); a click focuses the editor.
    ''' On the device these items open a picker dialog (AutoShowDialog); here the editor is in the row.</summary>
    Public MustInherit Class SenseEditItem
        Inherits SenseListItem

        Public ReadOnly Editor As Control
        Public Property AutoShowDialog As Boolean
        Public Property AutoShowDialogText As String = ""

        Protected Sub New(name As String, editor As Control, editorWidth As Integer)
            MyBase.New(name, 40)
            Me.Editor = editor
            editor.Width = editorWidth
            Controls.Add(editor)
            AddHandler editor.GotFocus, Sub() If List IsNot Nothing Then List.FocusedItem = Me
        End Sub

        ''' <summary>The text before the editor (the same as PrimaryText).</summary>
        Public Property LabelText As String
            Get
                Return PrimaryText
            End Get
            Set(value As String)
                PrimaryText = value
            End Set
        End Property

        Protected Overrides ReadOnly Property SideWidth As Integer
            Get
                Return Editor.Width
            End Get
        End Property

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            If Editor IsNot Nothing Then Editor.Location = New Point(Width - 6 - Editor.Width, Math.Max(0, (Height - Editor.Height) \ 2))
        End Sub

        Protected Overrides Sub ItemClicked()
            Editor.Focus()
        End Sub

        ''' <summary>Wires the editor so Enter or leaving it hands its text to take.</summary>
        Protected Sub OnEdited(take As Action)
            AddHandler Editor.Validated, Sub() take()
            AddHandler Editor.KeyDown, Sub(s As Object, e As KeyEventArgs) If e.KeyCode = Keys.Enter Then take()
        End Sub
    End Class

    ''' <summary>A whole number. Code may set any Value; the editor keeps to Minimum..Maximum and
    ''' sets Value when the user changes it.</summary>
    Public Class SensePanelNumericItem
        Inherits SenseEditItem

        Private _value As Integer
        Private _sync As Boolean

        Public Sub New(Optional name As String = "")
            MyBase.New(name, New NumericUpDown(), 70)
            AddHandler Box.ValueChanged, Sub() If Not _sync Then _value = CInt(Box.Value)
        End Sub

        Private ReadOnly Property Box As NumericUpDown
            Get
                Return DirectCast(Editor, NumericUpDown)
            End Get
        End Property

        Public Property Minimum As Integer
            Get
                Return CInt(Box.Minimum)
            End Get
            Set(value As Integer)
                _sync = True : Box.Minimum = value : ShowValue()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return CInt(Box.Maximum)
            End Get
            Set(value As Integer)
                _sync = True : Box.Maximum = value : ShowValue()
            End Set
        End Property

        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(value As Integer)
                _value = value : ShowValue()
            End Set
        End Property

        Private Sub ShowValue()
            _sync = True
            Box.Value = Math.Min(Box.Maximum, Math.Max(Box.Minimum, _value))
            _sync = False
        End Sub
    End Class

    ''' <summary>A time typed as h:mm. OnTimeChanged is raised when the user's edit changes Time, not
    ''' for a Time the program sets.</summary>
    Public Class SensePanelTimeItem
        Inherits SenseEditItem

        Private _time As New Time(0, 0)

        Public Event OnTimeChanged(Sender As Object, Time As Time)

        Public Sub New(Optional name As String = "")
            MyBase.New(name, New TextBox(), 80)
            OnEdited(AddressOf TakeEditor)
        End Sub

        ''' <summary>A new Time keeps the item's 24-hour format.</summary>
        Public Property Time As Time
            Get
                Return _time
            End Get
            Set(value As Time)
                If value Is Nothing Then value = New Time(0, 0)
                If _time.Is24HrFormat Then value.ConvertTo24HrFormat()
                _time = value
                Editor.Text = value.ToString()
            End Set
        End Property

        ''' <summary>Keeps the editor in the current format (ConvertTo24HrFormat may change it).</summary>
        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            If Not Editor.Focused AndAlso Editor.Text <> _time.ToString() Then Editor.Text = _time.ToString()
        End Sub

        Private Sub TakeEditor()
            Dim d As Date
            If Not Date.TryParse(Editor.Text, d) Then Editor.Text = _time.ToString() : Return
            Dim changed As Boolean = d.Hour <> _time.Hour OrElse d.Minute <> _time.Minute
            Time = New Time(d.Hour, d.Minute)
            If changed Then RaiseEvent OnTimeChanged(Me, _time)
        End Sub
    End Class

    ''' <summary>A date and time typed in the editor. OnDateTimeChanged is raised when the user's edit
    ''' changes DateTime, not for a DateTime the program sets.</summary>
    Public Class SensePanelDateTimeItem
        Inherits SenseEditItem

        Private _value As Date = Date.Now

        Public Event OnDateTimeChanged(Sender As Object, DateTime As Date)

        Public Sub New(Optional name As String = "")
            MyBase.New(name, New TextBox(), 140)
            Editor.Text = _value.ToString("g")
            OnEdited(AddressOf TakeEditor)
        End Sub

        Public Property DateTime As Date
            Get
                Return _value
            End Get
            Set(value As Date)
                _value = value
                Editor.Text = value.ToString("g")
            End Set
        End Property

        Private Sub TakeEditor()
            Dim d As Date
            If Not Date.TryParse(Editor.Text, d) Then Editor.Text = _value.ToString("g") : Return
            Dim changed As Boolean = (d <> _value)
            DateTime = d
            If changed Then RaiseEvent OnDateTimeChanged(Me, d)
        End Sub
    End Class

    ''' <summary>A text field after (or, in a multi-line layout, under) LabelText; Text, TextLength,
    ''' TextAlign and KeyUp are the field's.</summary>
    Public Class SensePanelTextboxItem
        Inherits SenseEditItem

        ''' <summary>Percent of the row's width the label takes in the single-line layout.</summary>
        Public Property LabelWidth As Integer = 40
        Public Property LayoutSytle As SenseTexboxLayoutStyle = SenseTexboxLayoutStyle.SingleLine

        Public Sub New(Optional name As String = "")
            MyBase.New(name, New TextBox(), 100)
            AddHandler Editor.KeyUp, Sub(s As Object, e As KeyEventArgs) OnKeyUp(e)
            AddHandler Editor.TextChanged, Sub() OnTextChanged(EventArgs.Empty)
        End Sub

        Private ReadOnly Property Box As TextBox
            Get
                Return DirectCast(Editor, TextBox)
            End Get
        End Property

        Public Overrides Property Text As String
            Get
                Return If(Editor Is Nothing, MyBase.Text, Box.Text)
            End Get
            Set(value As String)
                Box.Text = value
            End Set
        End Property

        Public ReadOnly Property TextLength As Integer
            Get
                Return Box.TextLength
            End Get
        End Property

        Public Property TextAlign As HorizontalAlignment
            Get
                Return Box.TextAlign
            End Get
            Set(value As HorizontalAlignment)
                Box.TextAlign = value
            End Set
        End Property

        Friend Overrides Function RowHeight(width As Integer) As Integer
            If LayoutSytle = SenseTexboxLayoutStyle.SingleLine Then Return Height
            Return Math.Max(Height, Font.Height + Box.Height + 12)
        End Function

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            If Editor Is Nothing Then Return
            If LayoutSytle = SenseTexboxLayoutStyle.SingleLine Then
                Box.Width = Math.Max(20, Width * (100 - Math.Min(90, LabelWidth)) \ 100 - 12)
                MyBase.OnLayout(levent)
            Else
                Box.Width = Math.Max(20, Width - 12)
                Box.Location = New Point(6, Math.Max(0, Height - Box.Height - 4))
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub PaintText(g As Graphics, r As Rectangle)
            If LayoutSytle <> SenseTexboxLayoutStyle.SingleLine Then r = New Rectangle(6, 2, Width - 12, Box.Top - 2)
            TextRenderer.DrawText(g, PrimaryText, Font, r, TextColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

End Namespace

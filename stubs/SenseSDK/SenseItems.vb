' Stand-in for the item types of StedySoft.SenseSDK that a SenseListControl shows. Each item is a
' control of its own: a mouse click (or PerformClick, which takes the same path) focuses it in its
' list and does the item's work: raise OnClick, toggle Status, open Children, or focus its editor.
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

    ''' <summary>A time of day (hours and minutes); values outside a day wrap round, so 1:-45 is 0:15.</summary>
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

        ''' <summary>True once ConvertTo24HrFormat was called: shown as 13:05 rather than 1:05 PM.</summary>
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

        Friend Container As SenseItemCollection
        Private _children As SenseItemCollection
        Private _index As Integer = -1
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

        ''' <summary>Position in the list it was added to (set when added); -1 when in none.</summary>
        Public Property Index As Integer Implements SenseListControl.ISenseListItem.Index
            Get
                Return _index
            End Get
            Set(value As Integer)
                _index = value
            End Set
        End Property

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

        ''' <summary>Highlights the item while the mouse button is down on it.</summary>
        Public Property ButtonAnimation As Boolean

        ''' <summary>Whether the list shows the item (kept apart from whether the list itself shows).</summary>
        Public Shadows Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : MyBase.Visible = value
                If Parent IsNot Nothing Then Parent.PerformLayout()
            End Set
        End Property

        ''' <summary>Whether the item takes clicks (kept apart from whether the list does).</summary>
        Public Shadows Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : MyBase.Enabled = value : Invalidate()
            End Set
        End Property

        ''' <summary>The list control this item's level belongs to, if any.</summary>
        Protected ReadOnly Property List As SenseListControl
            Get
                If Container Is Nothing Then Return Nothing
                Return Container.List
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

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            If List IsNot Nothing Then List.FocusedItem = Me
            ItemClicked()
        End Sub

        ''' <summary>The item's own work on a click.</summary>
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
            Dim r As New Rectangle(6, 0, Math.Max(0, Width - 12 - SideWidth), Height)
            PaintText(g, r)
            PaintSide(g, New Rectangle(Width - 6 - SideWidth, 0, SideWidth, Height))
            g.DrawLine(Pens.Gainsboro, 0, Height - 1, Width, Height - 1)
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

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name, 40)
        End Sub

        Protected Overrides Sub ItemClicked()
            RaiseEvent OnClick(Me)
        End Sub
    End Class

    ''' <summary>A push button showing Text that raises OnClick.</summary>
    Public Class SensePanelButtonItem
        Inherits SenseListItem

        Public Shadows Event OnClick(Sender As Object)

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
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

    ''' <summary>A section title (its Text); it takes no clicks.</summary>
    Public Class SensePanelDividerItem
        Inherits SenseListItem

        Public Sub New()
            Me("", "")
        End Sub

        Public Sub New(name As String)
            Me(name, "")
        End Sub

        Public Sub New(name As String, text As String)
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

    ''' <summary>An item that opens its Children in place of the list when clicked.</summary>
    Public Class SensePanelMoreItem
        Inherits SenseListItem

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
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

    ''' <summary>An item with an on/off Status; OnStatusChanged is raised whenever Status changes,
    ''' by a click or by code.</summary>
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
    End Class

    Public Class SensePanelOnOffItem
        Inherits SenseStatusItem

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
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

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            ControlPaint.DrawCheckBox(g, r.X + r.Width - 20, r.Y + r.Height \ 2 - 8, 16, 16,
                                      If(Status = ItemStatus.On, ButtonState.Checked, ButtonState.Normal))
        End Sub
    End Class

    ''' <summary>A choice of a group: a click checks it, and checking it unchecks the other radio
    ''' items with the same GroupName in the same level.</summary>
    Public Class SensePanelRadioItem
        Inherits SenseStatusItem

        Public Property GroupName As String = ""

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Overrides Property Status As ItemStatus
            Get
                Return MyBase.Status
            End Get
            Set(value As ItemStatus)
                If value = ItemStatus.On AndAlso Container IsNot Nothing Then
                    For Each it As SenseListItem In Container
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
            ControlPaint.DrawRadioButton(g, r.X + r.Width - 20, r.Y + r.Height \ 2 - 8, 16, 16,
                                         If(Status = ItemStatus.On, ButtonState.Checked, ButtonState.Normal))
        End Sub
    End Class

    ''' <summary>An item with an editor at its right (the Editor control); a click focuses the editor.</summary>
    Public MustInherit Class SenseEditItem
        Inherits SenseListItem

        Public ReadOnly Editor As Control

        ''' <summary>On the device these open a picker dialog; here the editor sits in the row.</summary>
        Public Property AutoShowDialog As Boolean
        Public Property AutoShowDialogText As String = ""

        Protected Sub New(name As String, editor As Control, editorWidth As Integer)
            MyBase.New(name, 40)
            Me.Editor = editor
            editor.Width = editorWidth
            Controls.Add(editor)
            AddHandler editor.GotFocus, Sub() If List IsNot Nothing Then List.FocusedItem = Me
        End Sub

        Protected Overrides ReadOnly Property SideWidth As Integer
            Get
                Return Editor.Width
            End Get
        End Property

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Editor.Location = New Point(Width - 6 - Editor.Width, Math.Max(0, (Height - Editor.Height) \ 2))
        End Sub

        Protected Overrides Sub ItemClicked()
            Editor.Focus()
        End Sub
    End Class

    ''' <summary>A whole number from Minimum to Maximum. Code may set any Value; the editor keeps
    ''' to the range and sets Value when the user changes it.</summary>
    Public Class SensePanelNumericItem
        Inherits SenseEditItem

        Private _value As Integer
        Private _sync As Boolean

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name, New NumericUpDown(), 70)
            AddHandler Box.ValueChanged, AddressOf EditorChanged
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
                _sync = True : Box.Minimum = value : _sync = False : ShowValue()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return CInt(Box.Maximum)
            End Get
            Set(value As Integer)
                _sync = True : Box.Maximum = value : _sync = False : ShowValue()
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

        Private Sub EditorChanged(sender As Object, e As EventArgs)
            If Not _sync Then _value = CInt(Box.Value)
        End Sub
    End Class

    ''' <summary>A time typed as hh:mm; OnTimeChanged is raised whenever Time changes, by the
    ''' editor or by code.</summary>
    Public Class SensePanelTimeItem
        Inherits SenseEditItem

        Private _time As New Time(0, 0)

        Public Event OnTimeChanged(Sender As Object, Time As Time)

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name, New TextBox(), 80)
            Editor.Text = _time.ToString()
            AddHandler Editor.Validated, Sub() TakeEditor()
            AddHandler Editor.KeyDown, Sub(s As Object, e As KeyEventArgs) If e.KeyCode = Keys.Enter Then TakeEditor()
        End Sub

        Public Property Time As Time
            Get
                Return _time
            End Get
            Set(value As Time)
                If value Is Nothing Then value = New Time(0, 0)
                If _time.Is24HrFormat Then value.ConvertTo24HrFormat()
                Dim changed As Boolean = value.Hour <> _time.Hour OrElse value.Minute <> _time.Minute
                _time = value
                Editor.Text = value.ToString()
                If changed Then RaiseEvent OnTimeChanged(Me, value)
            End Set
        End Property

        ''' <summary>Keeps the editor in the current format (ConvertTo24HrFormat may change it).</summary>
        Protected Overrides Sub PaintSide(g As Graphics, r As Rectangle)
            If Not Editor.Focused AndAlso Editor.Text <> _time.ToString() Then Editor.Text = _time.ToString()
        End Sub

        Private Sub TakeEditor()
            Dim d As Date
            If Date.TryParse(Editor.Text, d) Then Time = New Time(d.Hour, d.Minute) Else Editor.Text = _time.ToString()
        End Sub
    End Class

    ''' <summary>A date and time typed in the editor, under LabelText; OnDateTimeChanged is raised
    ''' whenever DateTime changes, by the editor or by code.</summary>
    Public Class SensePanelDateTimeItem
        Inherits SenseEditItem

        Private _value As Date = Date.Now

        Public Event OnDateTimeChanged(Sender As Object, DateTime As Date)

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
            MyBase.New(name, New TextBox(), 140)
            Editor.Text = _value.ToString("g")
            AddHandler Editor.Validated, Sub() TakeEditor()
            AddHandler Editor.KeyDown, Sub(s As Object, e As KeyEventArgs) If e.KeyCode = Keys.Enter Then TakeEditor()
        End Sub

        Public Property LabelText As String
            Get
                Return PrimaryText
            End Get
            Set(value As String)
                PrimaryText = value
            End Set
        End Property

        Public Property DateTime As Date
            Get
                Return _value
            End Get
            Set(value As Date)
                Dim changed As Boolean = (value <> _value)
                _value = value
                Editor.Text = value.ToString("g")
                If changed Then RaiseEvent OnDateTimeChanged(Me, value)
            End Set
        End Property

        Private Sub TakeEditor()
            Dim d As Date
            If Date.TryParse(Editor.Text, d) Then DateTime = d Else Editor.Text = _value.ToString("g")
        End Sub
    End Class

    ''' <summary>A text field under a label; Text, TextLength and KeyUp are the field's.</summary>
    Public Class SensePanelTextboxItem
        Inherits SenseEditItem

        Private _labelWidth As Integer = 40
        Private _layout As SenseTexboxLayoutStyle = SenseTexboxLayoutStyle.SingleLine

        Public Sub New()
            Me("")
        End Sub

        Public Sub New(name As String)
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
                If Editor Is Nothing Then Return MyBase.Text
                Return Box.Text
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

        Public Property LabelText As String
            Get
                Return PrimaryText
            End Get
            Set(value As String)
                PrimaryText = value
            End Set
        End Property

        ''' <summary>Share of the row's width (percent) the label takes in the single-line layout.</summary>
        Public Property LabelWidth As Integer
            Get
                Return _labelWidth
            End Get
            Set(value As Integer)
                _labelWidth = Math.Max(0, Math.Min(90, value)) : PerformLayout()
            End Set
        End Property

        ''' <summary>SingleLine: label and field side by side; otherwise the field sits under the label.</summary>
        Public Property LayoutSytle As SenseTexboxLayoutStyle
            Get
                Return _layout
            End Get
            Set(value As SenseTexboxLayoutStyle)
                _layout = value : PerformLayout()
            End Set
        End Property

        Friend Overrides Function RowHeight(width As Integer) As Integer
            If _layout = SenseTexboxLayoutStyle.SingleLine Then Return Height
            Return Math.Max(Height, Font.Height + Box.Height + 12)
        End Function

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            If _layout = SenseTexboxLayoutStyle.SingleLine Then
                Box.Width = Math.Max(20, Width * (100 - _labelWidth) \ 100 - 12)
                MyBase.OnLayout(levent)
            Else
                Box.Width = Math.Max(20, Width - 12)
                Box.Location = New Point(6, Math.Max(0, Height - Box.Height - 4))
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub PaintText(g As Graphics, r As Rectangle)
            If _layout <> SenseTexboxLayoutStyle.SingleLine Then r = New Rectangle(6, 2, Width - 12, Box.Top - 2)
            TextRenderer.DrawText(g, PrimaryText, Font, r, TextColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        End Sub
    End Class

End Namespace

' Stand-in for StedySoft.SenseSDK's SenseListControl and SenseHeaderControl: a list that shows one
' level of items top to bottom and scrolls, where an item's Children replace the list when opened
' (ShowChildren) and the list goes back to the parent level (ShowParent); and a header strip.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace StedySoft.SenseSDK

    ''' <summary>Items of one level: the list's top level or an item's Children.</summary>
    Public Class SenseItemCollection
        Inherits Collection(Of SenseListItem)

        Private ReadOnly _list As SenseListControl
        Private ReadOnly _owner As SenseListItem

        Friend Sub New(list As SenseListControl, owner As SenseListItem)
            _list = list : _owner = owner
        End Sub

        ''' <summary>The list control this level belongs to, found through the owning items.</summary>
        Friend ReadOnly Property List As SenseListControl
            Get
                If _list IsNot Nothing Then Return _list
                If _owner IsNot Nothing AndAlso _owner.Level IsNot Nothing Then Return _owner.Level.List
                Return Nothing
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As SenseListItem)
            MyBase.InsertItem(index, item)
            item.Level = Me
            Changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim item As SenseListItem = Me(index)
            MyBase.RemoveItem(index)
            If Not Contains(item) Then Release(item)
            Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each item As SenseListItem In Me
                Release(item)
            Next
            MyBase.ClearItems()
            Changed()
        End Sub

        Private Sub Release(item As SenseListItem)
            If item.Level Is Me Then item.Level = Nothing : item.Index = -1
        End Sub

        Private Sub Changed()
            For i As Integer = 0 To Count - 1
                Me(i).Index = i
            Next
            If List IsNot Nothing Then List.LevelChanged(Me)
        End Sub
    End Class

    Public Class SenseListControl
        Inherits Panel

        ''' <summary>What the list's events hand over: the item whose children open or close.</summary>
        Public Interface ISenseListItem
            ReadOnly Property Name As String
            Property Index As Integer
            ReadOnly Property Children As SenseItemCollection
        End Interface

        Public Event OnBeforeShowItemChildren(Sender As ISenseListItem, ByRef Cancel As Boolean)
        Public Event OnShowItemChildren(Sender As ISenseListItem)
        Public Event OnHideItemChildren(Sender As ISenseListItem)

        Private ReadOnly _root As SenseItemCollection
        Private ReadOnly _opened As New List(Of SenseListItem)  ' items whose children are shown, outermost first
        Private ReadOnly _bar As New VScrollBar() With {.Dock = DockStyle.Right, .SmallChange = 20, .Visible = False}
        Private _offset As Integer                               ' pixels scrolled down
        Private _focused As SenseListItem
        Private _updating As Integer
        Private _topIndex As Integer

        ' Finger-scrolling settings of the device list; kept, they have no effect with a mouse.
        Public Property IsSecondaryScrollType As Boolean
        Public Property MinimumMovement As Integer
        Public Property ShowScrollIndicator As Boolean
        Public Property Springback As Single
        Public Property ThreadSleep As Integer
        Public Property Velocity As Single

        Public Sub New()
            _root = New SenseItemCollection(Me, Nothing)
            BackColor = Color.White
            Controls.Add(_bar)
            AddHandler _bar.ValueChanged, Sub() ScrollTo(_bar.Value)
        End Sub

        ''' <summary>The items of the level now shown.</summary>
        Private ReadOnly Property Shown As SenseItemCollection
            Get
                If _opened.Count = 0 Then Return _root
                Return _opened(_opened.Count - 1).Children
            End Get
        End Property

        ''' <summary>The item at this position of the level now shown.</summary>
        Default Public ReadOnly Property Item(index As Integer) As SenseListItem
            Get
                Return Shown(index)
            End Get
        End Property

        Public Sub AddItem(item As SenseListItem)
            _root.Add(item)
        End Sub

        ''' <summary>Removes every item and goes back to the (now empty) top level.</summary>
        Public Sub Clear()
            _opened.Clear()
            _focused = Nothing
            _root.Clear()
        End Sub

        Public Sub BeginUpdate()
            _updating += 1
        End Sub

        Public Sub EndUpdate()
            If _updating > 0 Then _updating -= 1
            If _updating = 0 Then Rebuild()
        End Sub

        ''' <summary>The item last clicked or set; a click sets it before the item does its work.</summary>
        Public Property FocusedItem As SenseListItem
            Get
                Return _focused
            End Get
            Set(value As SenseListItem)
                _focused = value
                If value IsNot Nothing AndAlso Controls.Contains(value) Then ScrollIntoView(value)
            End Set
        End Property

        ''' <summary>The item whose children are shown now; Nothing on the top level.</summary>
        Public ReadOnly Property ParentFocusedItem As SenseListItem
            Get
                If _opened.Count = 0 Then Return Nothing
                Return _opened(_opened.Count - 1)
            End Get
        End Property

        Public Property TopIndex As Integer
            Get
                Return _topIndex
            End Get
            Set(value As Integer)
                _topIndex = value
                If value >= 0 AndAlso value < Shown.Count Then ScrollTo(Shown(value).Top + _offset)
            End Set
        End Property

        ''' <summary>Opens the focused item: raises OnBeforeShowItemChildren (which may cancel), shows
        ''' the item's Children in place of the list, then raises OnShowItemChildren.</summary>
        Public Sub ShowChildren()
            Dim item As SenseListItem = _focused
            If item Is Nothing Then Return
            Dim cancel As Boolean = False
            RaiseEvent OnBeforeShowItemChildren(item, cancel)
            If cancel Then Return
            _opened.Add(item)
            _focused = Nothing
            _offset = 0
            Rebuild()
            RaiseEvent OnShowItemChildren(item)
        End Sub

        ''' <summary>Goes back one level: the closed item becomes the focused item again, then
        ''' OnHideItemChildren is raised with the list already showing the parent level.</summary>
        Public Sub ShowParent()
            If _opened.Count = 0 Then Return
            Dim item As SenseListItem = _opened(_opened.Count - 1)
            _opened.RemoveAt(_opened.Count - 1)
            _focused = item
            _offset = 0
            Rebuild()
            ScrollIntoView(item)
            RaiseEvent OnHideItemChildren(item)
        End Sub

        ''' <summary>Moves the content by this many pixels (negative moves it up).</summary>
        Public Sub ScrollList(pixels As Integer)
            ScrollTo(_offset - pixels)
        End Sub

        Public Sub ScrollIntoView(item As SenseListItem)
            If Not Controls.Contains(item) Then Return
            Dim top As Integer = item.Top + _offset
            If top < _offset Then
                ScrollTo(top)
            ElseIf top + item.Height > _offset + ClientSize.Height Then
                ScrollTo(top + item.Height - ClientSize.Height)
            End If
        End Sub

        Private Sub ScrollTo(offset As Integer)
            If offset = _offset Then Return
            _offset = offset
            PerformLayout()
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            ScrollList(e.Delta \ 3)
        End Sub

        Friend Sub LevelChanged(level As SenseItemCollection)
            If level Is Shown Then Rebuild()
        End Sub

        ''' <summary>Puts the items of the shown level in the control.</summary>
        Private Sub Rebuild()
            If _updating > 0 OrElse IsDisposed Then Return
            SuspendLayout()
            Dim wanted As New List(Of Control) From {_bar}
            For Each it As SenseListItem In Shown
                If Not wanted.Contains(it) Then wanted.Add(it)
            Next
            For i As Integer = Controls.Count - 1 To 0 Step -1
                If Not wanted.Contains(Controls(i)) Then Controls.RemoveAt(i)
            Next
            For Each c As Control In wanted
                If Not Controls.Contains(c) Then Controls.Add(c)
            Next
            ResumeLayout(True)
            Invalidate()
        End Sub

        ''' <summary>Stacks the visible items of the shown level top to bottom, full width, from the
        ''' scroll offset; the scroll bar shows when they are taller than the control.</summary>
        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            If _updating > 0 OrElse _root Is Nothing Then Return
            Dim rows As New List(Of SenseListItem)
            For Each it As SenseListItem In Shown
                If it.Visible AndAlso Not rows.Contains(it) Then rows.Add(it)
            Next
            Dim view As Integer = ClientSize.Height, total As Integer = 0
            For Each it As SenseListItem In rows
                total += it.RowHeight(ClientSize.Width - _bar.Width)
            Next
            _bar.Visible = total > view
            Dim w As Integer = ClientSize.Width - If(_bar.Visible, _bar.Width, 0)
            _offset = Math.Max(0, Math.Min(_offset, total - view))
            If _bar.Visible Then
                _bar.Maximum = total - 1 : _bar.LargeChange = Math.Max(1, view) : _bar.Value = _offset
            End If
            Dim y As Integer = -_offset
            For Each it As SenseListItem In rows
                it.SetBounds(0, y, w, it.RowHeight(w))
                y += it.Height
            Next
        End Sub
    End Class

    ''' <summary>A strip that shows its Text as the page title.</summary>
    Public Class SenseHeaderControl
        Inherits Control

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
            BackColor = Color.FromArgb(48, 48, 48)
            ForeColor = Color.White
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(BackColor)
            Using f As New Font(Font, FontStyle.Bold)
                TextRenderer.DrawText(e.Graphics, Text, f, New Rectangle(8, 0, Width - 16, Height), ForeColor,
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End Using
        End Sub
    End Class

End Namespace

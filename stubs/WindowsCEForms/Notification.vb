' Stand-in for Microsoft.WindowsCE.Forms.Notification, the phone's notification bubble: while
' Visible, a small topmost window shows Caption and Text; it closes itself after InitialDuration
' seconds (0 = stays), or when Visible is set to False.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.WindowsCE.Forms

    Public Class Notification
        Inherits Component

        Private _caption As String = "", _text As String = ""
        Private _visible As Boolean
        Private _bubble As Form
        Private WithEvents _timer As New Timer()

        Public Property InitialDuration As Integer

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, "") : If _bubble IsNot Nothing Then _bubble.Text = _caption
            End Set
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "") : If _bubble IsNot Nothing Then _bubble.Controls(0).Text = _text
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Return
                _visible = value
                If value Then ShowBubble() Else CloseBubble()
            End Set
        End Property

        Private Sub ShowBubble()
            _bubble = New Form() With {.Text = _caption, .TopMost = True, .ShowInTaskbar = False,
                .FormBorderStyle = FormBorderStyle.FixedToolWindow, .Size = New Size(260, 130),
                .StartPosition = FormStartPosition.Manual}
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            _bubble.Location = New Point(area.Right - _bubble.Width, area.Top)
            ' Text is put into a plain Label here, so any HTML markup in it shows as written; the
            ' Windows Mobile notification renders Text as HTML.
            _bubble.Controls.Add(New Label() With {.Text = _text, .Dock = DockStyle.Fill, .Padding = New Padding(6)})
            AddHandler _bubble.FormClosed, AddressOf BubbleClosed
            _bubble.Show()
            If InitialDuration > 0 Then
                _timer.Interval = CInt(Math.Min(Integer.MaxValue, InitialDuration * 1000L))
                _timer.Start()
            End If
        End Sub

        Private Sub CloseBubble()
            _timer.Stop()
            If _bubble IsNot Nothing Then _bubble.Close()
            _bubble = Nothing
        End Sub

        Private Sub BubbleClosed(sender As Object, e As FormClosedEventArgs)
            _timer.Stop()
            _bubble = Nothing
            _visible = False
        End Sub

        Private Sub TimerTick(sender As Object, e As EventArgs) Handles _timer.Tick
            Visible = False
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then CloseBubble() : _timer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace

' Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the phone's soft keyboard (SIP). There is no
' soft keyboard here: Enabled is the "keyboard shown" state, and while it is shown the keyboard is
' taken to cover the bottom KeyboardHeight pixels of the screen's working area.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.WindowsCE.Forms

    Public Class InputPanel
        Inherits Component

        Private Const KeyboardHeight As Integer = 80
        Private _enabled As Boolean

        Public Event EnabledChanged As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>Whether the keyboard is shown; EnabledChanged is raised when this changes.</summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If value = _enabled Then Return
                _enabled = value
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The part of the screen the keyboard leaves free.</summary>
        Public ReadOnly Property VisibleDesktop As Rectangle
            Get
                Dim r As Rectangle = Screen.PrimaryScreen.WorkingArea
                If _enabled Then r.Height = Math.Max(0, r.Height - KeyboardHeight)
                Return r
            End Get
        End Property
    End Class

End Namespace

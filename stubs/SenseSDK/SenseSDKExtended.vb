' Stand-in for SenseSDKExtended.SensePanelItemEx: HTCContactsStyle2, a row whose primary text is
' wrapped over as many lines as it needs, and its options helper.
Imports System.Collections
Imports System.Drawing
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Namespace SenseSDKExtended

    Public NotInheritable Class SensePanelItemEx

        ''' <summary>A row that grows to show all of its (wrapped) PrimaryText.</summary>
        Public Class HTCContactsStyle2
            Inherits SensePanelItem

            Public Property PrimaryTextAlignment As StringAlignment = StringAlignment.Near

            ''' <summary>The table ProcessProperties made for this item.</summary>
            Public Property PropertyTable As Hashtable

            Friend Overrides Function RowHeight(width As Integer) As Integer
                Dim size As Size = TextRenderer.MeasureText(PrimaryText, Font, New Size(Math.Max(1, width - 12), 0), TextFormatFlags.WordBreak)
                Return Math.Max(Height, size.Height + 12)
            End Function

            Protected Overrides Sub PaintText(g As Graphics, r As Rectangle)
                Dim flags As TextFormatFlags = TextFormatFlags.WordBreak Or TextFormatFlags.VerticalCenter
                If PrimaryTextAlignment = StringAlignment.Center Then flags = flags Or TextFormatFlags.HorizontalCenter
                If PrimaryTextAlignment = StringAlignment.Far Then flags = flags Or TextFormatFlags.Right
                TextRenderer.DrawText(g, PrimaryText, Font, r, TextColor, flags)
            End Sub
        End Class

        Public NotInheritable Class HTCContactsStyle2Options

            ''' <summary>Collects the item's display settings into a table.</summary>
            Public Shared Function ProcessProperties(item As HTCContactsStyle2) As Hashtable
                Dim t As New Hashtable()
                t("PrimaryText") = item.PrimaryText
                t("PrimaryTextAlignment") = item.PrimaryTextAlignment
                t("ButtonAnimation") = item.ButtonAnimation
                Return t
            End Function
        End Class
    End Class

End Namespace

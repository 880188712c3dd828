' Stand-in for StedySoft.SenseSDK.DrawingCE.SenseAPIs: the Sense message box and the Sense fonts.
Imports System.Drawing
Imports System.Windows.Forms

Namespace StedySoft.SenseSDK.DrawingCE

    Public NotInheritable Class SenseAPIs

        Public NotInheritable Class SenseMessageBox

            Public Shared Function Show(text As String, caption As String) As DialogResult
                Return MessageBox.Show(text, caption)
            End Function
        End Class

        Public NotInheritable Class SenseFont

            ''' <summary>Fonts for controls.</summary>
            Public NotInheritable Class Control

                ''' <summary>The font list rows are written in.</summary>
                Public Shared ReadOnly LabelFont As New Font(FontFamily.GenericSansSerif, 10.0F)
            End Class
        End Class
    End Class

End Namespace

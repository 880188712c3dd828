' Stand-in for StedySoft.SenseSDK.DrawingCE.SenseAPIs: the Sense message box and the Sense fonts.
Imports System.Drawing
Imports System.Windows.Forms

Namespace StedySoft.SenseSDK.DrawingCE

    Public NotInheritable Class SenseAPIs

        Public NotInheritable Class SenseMessageBox

            ''' <summary>A box with the text and OK, shown until OK is clicked. It runs no modal loop of
            ''' Mono's but its own, so that the box goes, and the other windows go on as before, when
            ''' the thread that shows it is aborted.</summary>
            Public Shared Function Show(text As String, caption As String) As DialogResult
                Dim box As New MessageBoxForm With {.Text = caption, .TopMost = True, .ClientSize = New Size(240, 100),
                    .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen}
                Dim ok As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
                AddHandler ok.Click, Sub() box.Close()
                box.Controls.Add(New Label With {.Text = text, .Dock = DockStyle.Fill})
                box.Controls.Add(ok)
                Try
                    box.Show()
                    Do While box.Visible
                        Application.DoEvents()
                        Threading.Thread.Sleep(20)
                    Loop
                    Return DialogResult.OK
                Finally
                    box.Dispose()
                End Try
            End Function

            Private Class MessageBoxForm
                Inherits Form
            End Class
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

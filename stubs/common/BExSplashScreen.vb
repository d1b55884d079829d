' Stands in for the maker's about box (com.sap.bi.et.common.BExControls.BExSplashScreen): a plain
' WinForms dialog.
Imports System.Drawing
Imports System.Windows.Forms

Namespace com.sap.bi.et.common.BExControls

    ''' <summary>Holds the list of the maker's tools.</summary>
    Public NotInheritable Class BExControls

        Private Sub New()
        End Sub

        ''' <summary>The tools an about box can be shown for.</summary>
        Public Enum BExApps As Integer
            QueryDesigner = 0
        End Enum

    End Class

    ''' <summary>The about box.</summary>
    Public NotInheritable Class BExSplashScreen

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Shows name and version of iApp, iAdditionalText and the connection text, modal, until
        ''' the user closes it.
        ''' </summary>
        ''' <param name="iVersion">Version of the tool's file, or Nothing</param>
        ''' <param name="iOwner">Owner window (an IWin32Window), or Nothing</param>
        ''' <param name="iImage">Picture to show (an Image), or Nothing</param>
        Public Shared Sub ShowAboutBox(ByVal iApp As BExControls.BExApps, ByVal iVersion As FileVersionInfo, ByVal iAdditionalText As String, ByVal iOwner As Object, ByVal iImage As Object, ByVal iConnectionText As String)
            Using lForm As New Form
                lForm.Text = "About"
                lForm.FormBorderStyle = FormBorderStyle.FixedDialog
                lForm.MinimizeBox = False
                lForm.MaximizeBox = False
                lForm.ShowInTaskbar = False
                lForm.StartPosition = FormStartPosition.CenterParent
                lForm.ClientSize = New Size(360, 170)

                Dim lText As String = iApp.ToString()
                If iVersion IsNot Nothing Then
                    lText &= Environment.NewLine & "Version " & iVersion.FileVersion
                End If
                If iAdditionalText <> "" Then
                    lText &= Environment.NewLine & iAdditionalText
                End If
                If iConnectionText <> "" Then
                    lText &= Environment.NewLine & "Connection: " & iConnectionText
                End If

                Dim lLabel As New Label
                lLabel.Name = "lblAbout"
                lLabel.Text = lText
                lLabel.SetBounds(12, 12, 336, 110)
                If TypeOf iImage Is Image Then
                    Dim lPicture As New PictureBox
                    lPicture.Image = DirectCast(iImage, Image)
                    lPicture.SetBounds(12, 12, 64, 64)
                    lPicture.SizeMode = PictureBoxSizeMode.Zoom
                    lLabel.SetBounds(84, 12, 264, 110)
                    lForm.Controls.Add(lPicture)
                End If

                Dim lOk As New Button
                lOk.Name = "btnOk"
                lOk.Text = "OK"
                lOk.DialogResult = DialogResult.OK
                lOk.SetBounds(273, 135, 75, 23)

                lForm.Controls.Add(lLabel)
                lForm.Controls.Add(lOk)
                lForm.AcceptButton = lOk
                lForm.CancelButton = lOk
                lForm.ShowDialog(TryCast(iOwner, IWin32Window))
            End Using
        End Sub

    End Class

End Namespace

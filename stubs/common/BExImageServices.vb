' Stands in for the maker's image services (com.sap.bi.et.common.BExImageServices): keyed images
' kept in the shared image list. The images are blank placeholders.
Imports System.Drawing

Namespace com.sap.bi.et.common

    ''' <summary>Images addressed by a key; each one is added once to the shared small image list.</summary>
    Public NotInheritable Class BExImageServices

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The image of iKey, made transparent in iTransparentColor (an RGB value; -1 for none).
        ''' The first call for a key adds it to BExSharedImageList.SmallImageList.
        ''' </summary>
        Public Shared Function SAPImage(ByVal iKey As String, ByVal iTransparentColor As Integer) As Image
            Dim lList As System.Windows.Forms.ImageList = BExSharedImageList.SmallImageList
            SyncLock lList
                If Not lList.Images.ContainsKey(iKey) Then
                    Dim lImage As New Bitmap(lList.ImageSize.Width, lList.ImageSize.Height)
                    If iTransparentColor <> -1 Then
                        lImage.MakeTransparent(Color.FromArgb(&HFF000000 Or iTransparentColor))
                    End If
                    lList.Images.Add(iKey, lImage)
                End If
                Return lList.Images(iKey)
            End SyncLock
        End Function

        ''' <summary>Index of iKey in the shared small image list, -1 before SAPImage added it.</summary>
        Public Shared Function SAPImageListIndexByKey(ByVal iKey As String) As Integer
            Return BExSharedImageList.SmallImageList.Images.IndexOfKey(iKey)
        End Function

    End Class

End Namespace

''' <summary>
''' Draws images through colour matrices that fade them or turn them grey, blends two bitmaps along
''' a diagonal, paints tiled wavy lines under message text, and classifies the screen DPI. Every
''' modified draw reuses one shared ImageAttributes object: each call to DrawImageModified first
''' loads the chosen matrix into it, then draws with it. The text overload of DrawMessageLine
''' measures each paragraph and hands positions and widths to the pixel overload. That overload
''' tiles a brush that GetMessageTexture builds once per message type and keeps for reuse.
''' </summary>
Friend Class QDgGraphics

    Public Sub New()
    End Sub


    Private Shared sIdentityMatrixItems()() As Single = { _
                   New Single() {1, 0, 0, 0, 0}, _
                   New Single() {0, 1, 0, 0, 0}, _
                   New Single() {0, 0, 1, 0, 0}, _
                   New Single() {0, 0, 0, 1, 0}, _
                   New Single() {0, 0, 0, 0, 1} _
    }

    Private Shared sSemitransparentLightMatrixItems()() As Single = { _
                   New Single() {1, 0, 0, 0, 0}, _
                   New Single() {0, 1, 0, 0, 0}, _
                   New Single() {0, 0, 1, 0, 0}, _
                   New Single() {0, 0, 0, 0.4, 0}, _
                   New Single() {0, 0, 0, 0, 1} _
    }

    Private Shared sSemitransparentMediumMatrixItems()() As Single = { _
                   New Single() {1, 0, 0, 0, 0}, _
                   New Single() {0, 1, 0, 0, 0}, _
                   New Single() {0, 0, 1, 0, 0}, _
                   New Single() {0, 0, 0, 0.6, 0}, _
                   New Single() {0, 0, 0, 0, 1} _
    }

    Private Shared sSemitransparentDarkMatrixItems()() As Single = { _
                   New Single() {1, 0, 0, 0, 0}, _
                   New Single() {0, 1, 0, 0, 0}, _
                   New Single() {0, 0, 1, 0, 0}, _
                   New Single() {0, 0, 0, 0.7, 0}, _
                   New Single() {0, 0, 0, 0, 1} _
    }

#Region "Puh, IMO strange that there is no standard textures..."
    ''' <summary>
    ''' Each output channel becomes 0.4R + 0.6G + 0.3B, so pure red (255,0,0) becomes grey 102; the
    ''' weights add up to 1.3, which brightens white past its limit, and alpha is cut to 80%.
    ''' </summary>
    Private Shared sGreyscaleMatrixItems()() As Single = { _
                   New Single() {0.4, 0.4, 0.4, 0, 0}, _
                   New Single() {0.6, 0.6, 0.6, 0, 0}, _
                   New Single() {0.3, 0.3, 0.3, 0, 0}, _
                   New Single() {0, 0, 0, 0.8, 0}, _
                   New Single() {0, 0, 0, 0, 1} _
    }
#End Region

    Private Shared sIdentityMatrix As New Imaging.ColorMatrix(sIdentityMatrixItems)
    Private Shared sSemitransparentLightMatrix As New Imaging.ColorMatrix(sSemitransparentLightMatrixItems)
    Private Shared sSemitransparentMediumMatrix As New Imaging.ColorMatrix(sSemitransparentMediumMatrixItems)
    Private Shared sSemitransparentDarkMatrix As New Imaging.ColorMatrix(sSemitransparentDarkMatrixItems)
    Private Shared sGreyscaleMatrix As New Imaging.ColorMatrix(sGreyscaleMatrixItems)

    Private Shared sImageAttributes As New System.Drawing.Imaging.ImageAttributes

    ''' <summary>
    ''' Indexed by the integer value of the message type, so only values 0 to 4 have a colour; type
    ''' 0 maps to Transparent, which gives an invisible line.
    ''' </summary>
    Private Shared MessageColors() As Color = {Color.Transparent, Color.Blue, Color.Orange, Color.Red, Color.Black}

    Public Shared Sub DrawImageModified(ByVal iG As Graphics, ByVal iModifier As QDeImageModifier, ByVal iImage As Image, ByVal iPosition As Rectangle)

        Select Case iModifier
            Case QDeImageModifier.Unmodified
                sImageAttributes.SetColorMatrix(sIdentityMatrix, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
            Case QDeImageModifier.SemitransparentLight
                sImageAttributes.SetColorMatrix(sSemitransparentLightMatrix, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
            Case QDeImageModifier.SemitransparentMedium
                sImageAttributes.SetColorMatrix(sSemitransparentMediumMatrix, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
            Case QDeImageModifier.SemitransparentDark
                sImageAttributes.SetColorMatrix(sSemitransparentDarkMatrix, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
            Case QDeImageModifier.Greyscale
                sImageAttributes.SetColorMatrix(sGreyscaleMatrix, Drawing.Imaging.ColorMatrixFlag.Default, Drawing.Imaging.ColorAdjustType.Bitmap)
        End Select

        ' The source rectangle starts at 0,0 and is the same size as the destination, so the image
        ' is not scaled; a destination smaller than the image shows only its top-left part.
        iG.DrawImage(iImage, iPosition, 0, 0, iPosition.Width, iPosition.Height, GraphicsUnit.Pixel, sImageAttributes)

    End Sub

    Public Shared Sub DrawImageModified(ByVal iG As Graphics, ByVal iModifier As QDeImageModifier, ByVal iImage As Image, ByVal iX As Integer, ByVal iY As Integer)
        Dim lPosition As New Rectangle(iX, iY, iImage.Width, iImage.Height)
        QDgGraphics.DrawImageModified(iG, iModifier, iImage, lPosition)
    End Sub


    ''' <summary>
    ''' The result is the size of the first image, and the second image must not be larger; rows
    ''' where y is at least the second image's width make lSepX negative and GetPixel throws, so
    ''' that image is expected to be at least as wide as it is tall.
    ''' </summary>
    Public Shared Function CreateDiagonalOverlay(ByVal iImage1 As Bitmap, ByVal iImage2 As Bitmap, ByVal iWithSeparator As Boolean) As Bitmap
        Dim lReturnValue As New Bitmap(iImage1.Width, iImage1.Height)
        Dim lG As Graphics = Graphics.FromImage(lReturnValue)
        ' The first image is the faded background, drawn at 70% opacity.
        DrawImageModified(lG, QDeImageModifier.SemitransparentDark, iImage1, 0, 0)
        lG.Dispose()
        Dim lRightX, lY As Integer
        Dim lSepX As Integer
        Dim lColor As Color
        For lY = 0 To iImage2.Height - 1
            ' Each row copies from the anti-diagonal to the right edge: with width 16, row 0
            ' copies only x=15 and row 3 copies x=12..15, which fills the lower-right triangle
            ' with the second image.
            lSepX = iImage2.Width - lY - 1
            For lRightX = lSepX To iImage2.Width - 1
                lColor = iImage2.GetPixel(lRightX, lY)
                lReturnValue.SetPixel(lRightX, lY, lColor)
            Next
            If iWithSeparator Then
                ' The first and last rows are skipped; on the other rows lSepX is at least 1, so
                ' lSepX - 1 stays inside the bitmap.
                If lY > 0 AndAlso lY < iImage2.Height - 1 Then
                    lReturnValue.SetPixel(lSepX, lY, SystemColors.Window)
                    lReturnValue.SetPixel(lSepX - 1, lY, SystemColors.ControlDarkDark)
                End If
            End If
        Next
        Return lReturnValue
    End Function

#Region "Messages"
    Private Shared Function GetMessageTexture(ByVal iMessageType As QDeMessageType) As TextureBrush
        ' Built lazily and cached for the life of the process, one slot per type value; the
        ' brushes are never disposed.
        Static lMessageTextures(5) As TextureBrush

        If lMessageTextures(CInt(iMessageType)) Is Nothing Then
            Dim lColor As Color = MessageColors(CInt(iMessageType))
            ' The 4x3 pattern puts the colour at x=1 in row 0, at x=0 and x=2 in row 1, and at x=3
            ' in row 2; tiled, this forms a zigzag line three pixels high.
            Dim lImage As New Bitmap(4, 3, Imaging.PixelFormat.Format32bppArgb)
            lImage.SetPixel(0, 0, Color.Transparent)
            lImage.SetPixel(1, 0, lColor)
            lImage.SetPixel(2, 0, Color.Transparent)
            lImage.SetPixel(3, 0, Color.Transparent)
            lImage.SetPixel(0, 1, lColor)
            lImage.SetPixel(1, 1, Color.Transparent)
            lImage.SetPixel(2, 1, lColor)
            lImage.SetPixel(3, 1, Color.Transparent)
            lImage.SetPixel(0, 2, Color.Transparent)
            lImage.SetPixel(1, 2, Color.Transparent)
            lImage.SetPixel(2, 2, Color.Transparent)
            lImage.SetPixel(3, 2, lColor)
            lMessageTextures(CInt(iMessageType)) = New TextureBrush(lImage, Drawing2D.WrapMode.Tile)
            lImage.Dispose()
        End If
        Return lMessageTextures(CInt(iMessageType))
    End Function

    Public Shared Sub DrawMessageLine(ByVal iGraphics As Graphics, ByVal iMessageType As QDeMessageType, ByVal iX As Integer, ByVal iY As Integer, ByVal iWidth As Integer)
        ' A width of zero or less draws nothing and also avoids building a zero-width Bitmap,
        ' which would throw.
        If iWidth > 0 Then
            Dim lTexture As TextureBrush = GetMessageTexture(iMessageType)
            ' Drawing through a temporary bitmap makes the tiling start at the line's own left
            ' edge instead of the target's origin, so every line shows the same pattern phase.
            Dim lImage As New Bitmap(iWidth, 3, Imaging.PixelFormat.Format32bppArgb)
            Dim lGraphics As Graphics = Graphics.FromImage(lImage)
            lGraphics.FillRectangle(lTexture, 0, 0, lImage.Width, lImage.Height)
            lGraphics.Dispose()
            iGraphics.DrawImageUnscaled(lImage, iX, iY)
            lImage.Dispose()
        End If
    End Sub

    Public Shared Sub DrawMessageLine(ByVal iGraphics As Graphics, ByVal iMessageType As QDeMessageType, ByVal iTextRectangle As Rectangle, ByVal iText As String, ByVal iFont As Font, ByVal iVerticalAlignment As QDeVerticalAlignment)
        Dim lParagraphs() As String = iText.Split(Char.Parse(vbLf))
        Dim lSingleParagraph As String
        Dim lTextSize As SizeF
        Dim lTextPosition As PointF
        lTextPosition = New PointF
        ' The whole text block is measured so that it can be aligned in the rectangle; an
        ' alignment not listed here leaves Y at 0.
        lTextSize = iGraphics.MeasureString(iText, iFont)
        lTextPosition.X = iTextRectangle.X
        Select Case iVerticalAlignment
            Case Is = QDeVerticalAlignment.Top
                lTextPosition.Y = 0.0!
            Case Is = QDeVerticalAlignment.Middle
                ' Example: a 40-pixel rectangle with 20-pixel text gives Y = 10 - 1.4 = 8.6 before
                ' the rectangle's Top is added.
                lTextPosition.Y = (iTextRectangle.Height - lTextSize.Height) / 2 - 1.4!
            Case Is = QDeVerticalAlignment.Bottom
                lTextPosition.Y = iTextRectangle.Height - lTextSize.Height
        End Select
        lTextPosition.Y += iTextRectangle.Top
        For Each lSingleParagraph In lParagraphs
            lTextSize = iGraphics.MeasureString(lSingleParagraph, iFont)
            ' Y moves to the bottom of each paragraph before its line is drawn, so the zigzag sits
            ' under that paragraph; continuing the example, a first paragraph 20 high gives 27.2,
            ' which CInt rounds to 27.
            lTextPosition.Y += lTextSize.Height - 1.4!
            ' The width is limited to the rectangle, so long paragraphs are not underlined beyond
            ' it.
            QDgGraphics.DrawMessageLine(iGraphics, iMessageType, CInt(lTextPosition.X), CInt(lTextPosition.Y), CInt(Math.Min(lTextSize.Width, iTextRectangle.Width)))
        Next
    End Sub
#End Region

#Region "Font Size Type"
    Public Shared ReadOnly Property FontSizeType(ByVal iGraphics As Graphics) As QDeFontSizeType
        Get
            ' Each branch below replaces this value, so Nil is never returned.
            Dim lReturnValue As QDeFontSizeType = QDeFontSizeType.Nil
            Dim lDpiX As Single = iGraphics.DpiX

            ' 96 and 120 must match exactly; any other DPI, such as 144, is reported as Custom.
            If lDpiX = 96.0F Then
                lReturnValue = QDeFontSizeType.Small
            ElseIf lDpiX = 120.0F Then
                lReturnValue = QDeFontSizeType.Large
            Else
                lReturnValue = QDeFontSizeType.Custom
            End If

            Return lReturnValue

        End Get
    End Property
#End Region


End Class

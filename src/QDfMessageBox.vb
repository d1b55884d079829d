#Region "Imports"
Imports System.ComponentModel
Imports Microsoft.Win32

Imports com.sap.bi.et.common.appl
#End Region

''' <summary>
''' This class emulates some of the features of the Windows standard dialog MessageBox.
''' This class supports more than three buttons that can be labeled by clients.
''' The label and image resources doesn't have windows translations so we have an own.
''' This class has no icon for beep (only small pc speaker symbol),
''' therefore icons from system message box resources are used.
''' </summary>
Partial Friend Class QDfMessageBox

#Region "Fields"
    Private Const mcItemSpace As Integer = 10
    Private Const mcMaxWidth As Integer = 700
    Private mDefaultButton As Button
#End Region

#Region "Constructors and destructors"
    ''' <summary>
    ''' Constructor. The dialog is initialized for the indicated button type.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()

    End Sub
#End Region

#Region "Layout"

    ''' <summary>
    ''' Overridden to make sure that the focus is in the right place to allow ease of
    ''' keyboard interaction.
    ''' </summary>
    Protected Overrides Sub OnActivated(ByVal e As EventArgs)
        ' Focus is set on every activation, not only the first. Returning to the dialog from
        ' another window therefore puts the focus back on the default button. When Focus returns
        ' False, an attached debugger stops here.
        MyBase.OnActivated(e)
        If mDefaultButton IsNot Nothing AndAlso _
                   Not mDefaultButton.Focus() Then
            Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' This enumeration indicates the alignment of the message and the buttons.
    ''' </summary>
    Public Enum Orientation
        Horizontal  ' use this default value to make the program more robust if a new member is added
        Vertical
    End Enum

    ''' <summary>
    ''' Helper class to encapsulate the three button boxes for yes/no only, yes/no/cancel only
    ''' and the other screen buttons. The button box handles locations, sizes and visibility of
    ''' related buttons.
    ''' </summary>
    Private Class ButtonBox

#Region "Fields"
        Private mOrientation As QDfMessageBox.Orientation
        Private mButtons As New ArrayList
        Private mOwner As QDfMessageBox
#End Region

#Region "Add and get button"
        ''' <summary>
        ''' Creates a new button with the given parameter set and adds it to the owner.
        ''' </summary>
        Public Sub Add(ByVal iText As String, _
                       ByVal iDialogResult As DialogResult)

            Dim oButton As New Button
            ' Size, anchor and flat style come from the hidden template button, so changing the
            ' template in the designer changes every dialog button.
            Dim oTemplateButton As Button = mOwner.oTemplateButton

            oButton.Text = iText
            oButton.DialogResult = iDialogResult
            oButton.Size = oTemplateButton.Size
            oButton.Anchor = oTemplateButton.Anchor
            oButton.FlatStyle = oTemplateButton.FlatStyle

            mButtons.Add(oButton)
            ' TabIndex follows the order of adding, starting at 1 after the template button's 0,
            ' so Tab moves through the buttons in display order.
            oButton.TabIndex = mButtons.Count

            mOwner.Controls.Add(oButton)

        End Sub


        ''' <summary>
        ''' Convenience function, similar to Add(,), but this determines the text
        ''' from the dialog result.
        ''' </summary>
        Public Sub Add(ByVal iDialogResult As DialogResult)
            ' The enum name, for example "Abort", is only a provisional label; FillDefaultButtons
            ' replaces it with the localized text.
            Add(iDialogResult.ToString, iDialogResult)
        End Sub


        ''' <summary>
        ''' Zero-based, in the order the buttons were added.
        ''' </summary>
        Public Function GetButton(ByVal iButtonId As Integer) As Button
            Return DirectCast(mButtons(iButtonId), Button)
        End Function
#End Region

#Region "Layout related properties"
        Public Property Orientation() As QDfMessageBox.Orientation
            Get
                Return mOrientation
            End Get
            Set(ByVal value As QDfMessageBox.Orientation)
                mOrientation = value
            End Set
        End Property


        ''' <summary>
        ''' Determines and returns the overall width of the added buttons.
        ''' </summary>
        Public ReadOnly Property Width() As Integer
            Get
                ' Horizontal: a leading space plus each button and its trailing space, for example
                ' three 75-pixel buttons give 10+3*85 = 265. Vertical: the widest button plus one
                ' space, 85.
                Dim nWidth As Integer = mcItemSpace

                For Each oButton As Button In mButtons
                    If Orientation = Orientation.Horizontal Then
                        nWidth += oButton.Width + mcItemSpace
                    ElseIf Orientation = Orientation.Vertical Then
                        nWidth = Math.Max(nWidth, _
                                     oButton.Width + mcItemSpace)
                    Else
                        Log.Debug.Fail("Unknown orientation of button box", "")
                    End If
                Next

                Return nWidth
            End Get
        End Property


        ''' <summary>
        ''' Determines and returns the overall height of the added buttons.
        ''' </summary>
        Public ReadOnly Property Height() As Integer
            Get
                ' Horizontal: the tallest button plus one space, 23+10 = 33. Vertical: a leading
                ' space plus each button and its trailing space.
                Dim nHeight As Integer = mcItemSpace

                For Each oButton As Button In mButtons
                    If Orientation = Orientation.Horizontal Then
                        nHeight = Math.Max(nHeight, _
                                           oButton.Height + mcItemSpace)
                    ElseIf Orientation = Orientation.Vertical Then
                        nHeight += oButton.Height + mcItemSpace
                    Else
                        Log.Debug.Fail("Unknown orientation of button box", "")
                    End If
                Next

                Return nHeight

            End Get
        End Property
#End Region

#Region "Constructor and methods"
        Public Sub New(ByVal iOwner As QDfMessageBox)
            MyBase.New()
            mOwner = iOwner
        End Sub
#End Region

        Public Sub Show(ByVal iLocation As Point)
            Dim nLocation As Point
            ' For an unknown orientation nLocation keeps its default of (0,0) after the failure
            ' report.
            If Orientation = Orientation.Horizontal Then
                nLocation = New Point(iLocation.X + mcItemSpace, iLocation.Y)
            ElseIf Orientation = Orientation.Vertical Then
                nLocation = New Point(iLocation.X, iLocation.Y + mcItemSpace)
            Else
                Log.Debug.Fail("Unknown orientation of button box", "")
            End If
            ' Each button is placed at the running position, which is then advanced by the button
            ' size plus mcItemSpace. This matches the totals computed by Width and Height.
            For Each oButton As Button In mButtons
                oButton.Location = nLocation
                oButton.Visible = True
                If Orientation = Orientation.Horizontal Then
                    nLocation.X += oButton.Width + mcItemSpace
                Else
                    nLocation.Y += oButton.Height + mcItemSpace
                End If

            Next
        End Sub
    End Class


#End Region

#Region "Functionality"

    ''' <summary>
    ''' Shows the given message in a dialog box similar to the Windows MessageBox class.
    ''' </summary>
    Public Overloads Shared Function Show(ByVal iText As String, _
                                   ByVal iCaption As String, _
                                   ByVal iButtons As MessageBoxButtons, _
                                   ByVal iIcon As MessageBoxIcon, _
                                   ByVal iDefaultButton As MessageBoxDefaultButton, _
                                   ByVal iOptions As MessageBoxOptions) _
                             As System.Windows.Forms.DialogResult

        ' ##########################################################################
        ' Create controls
        ' ##########################################################################
        Dim cMessageBox As New QDfMessageBox
        Dim cButtonBox As New ButtonBox(cMessageBox)
        ' Only the horizontal layout is used here; the vertical branches of LayoutDialog and
        ' ButtonBox are reached only if this value changes.
        Dim nOrientation As Orientation = Orientation.Horizontal

        ' ##########################################################################
        ' First add the buttons depending on the enumeration AND the given labels
        ' and the given return values.
        ' ##########################################################################
        cMessageBox.Text = iCaption
        ' The buttons must exist before layout, because the dialog size depends on ButtonBox.Width
        ' and ButtonBox.Height.
        FillDefaultButtons(iButtons, cButtonBox)

        ' ##########################################################################
        ' Determine size of the message text and of the icon image
        ' ##########################################################################
        Dim oTextSize As Size
        Using oGraphics As Graphics = Graphics.FromHwnd(cMessageBox.Handle)
            oTextSize = oGraphics.MeasureString( _
                        iText, _
                        cMessageBox.Font, _
                        mcMaxWidth).ToSize
        End Using

        ' ToSize truncates the fractional SizeF from MeasureString. The extra pixel in each
        ' direction keeps the label from clipping or rewrapping text that measured, for example,
        ' 212.6 wide. Text is wrapped at mcMaxWidth (700) pixels.
        oTextSize.Height = oTextSize.Height + 1
        oTextSize.Width = oTextSize.Width + 1

        ' GetImage also plays the matching system sound, so the sound starts while the dialog is
        ' still being laid out, before it appears.
        Dim oImage As Image = cMessageBox.GetImage(iIcon)
        Dim oImageSize As Size = oImage.Size

        ' ##########################################################################
        ' In principle we could here change the size of the dialog, which determines
        ' the orientation; in an early version we did this automatically depending on
        ' the text size. We decided to drop that in favor of a simpler user interface.
        ' ##########################################################################
        cMessageBox.LayoutDialog(nOrientation, _
                                 oTextSize, _
                                 oImageSize, _
                                 cButtonBox)

        ' ##########################################################################
        ' The client asked for an icon but all components must be visible. So just
        ' set the icon inside the image.
        ' ##########################################################################
        cMessageBox.oImage.Image = oImage

        ' ##########################################################################
        ' Set text
        ' ##########################################################################
        cMessageBox.oText.Text = iText

        ' ##########################################################################
        ' Store the default button for setting the input focus in OnActivated event.
        ' ##########################################################################
        Dim nButtonId As Integer = iDefaultButton \ 256
        ' MessageBoxDefaultButton values step by 256 (Button1 = 0, Button2 = 256, Button3 = 512),
        ' so integer division gives the zero-based index in the button box. For example, Button2
        ' gives 1, the second button added. The index must exist: Button3 with OKCancel makes the
        ' ArrayList throw ArgumentOutOfRangeException before the dialog is shown.
        cMessageBox.mDefaultButton = cButtonBox.GetButton(nButtonId)

        ' ##########################################################################
        ' Show dialog box
        ' ##########################################################################
        Dim oResult As DialogResult = cMessageBox.ShowDialog()

        ' The image is disposed only after ShowDialog returns, because oImage displays it until
        ' the dialog closes.
        oImage.Dispose()
        cMessageBox.Dispose()

        Return oResult

    End Function

    ''' <summary>
    ''' Sizes the form and places the buttons, icon and text. iTextBox and iImageBox are the
    ''' measured sizes of the message text and the icon.
    ''' </summary>
    Private Overloads Sub LayoutDialog(ByVal iOrientation As Orientation, _
                                       ByVal iTextBox As Size, _
                                       ByVal iImageBox As Size, _
                                       ByVal iButtonBox As ButtonBox)

        Dim oSize As Size
        Dim nAreaHeight As Integer
        Dim nAreaWidth As Integer
        Dim oLocation As Point

        iButtonBox.Orientation = iOrientation

        ' ##########################################################################
        ' Determine form size according to orientation
        ' ##########################################################################
        nAreaHeight = mcItemSpace + Math.Max(iImageBox.Height, _
                                             iTextBox.Height) + _
                      mcItemSpace

        If iOrientation = Orientation.Horizontal Then
            ' The width is the larger of the message area and the button row, and never less than
            ' 117. For example, with a 32-pixel icon, 50-pixel text and one 75-pixel button:
            ' 10+32+10+50+10 = 112, the button row is 10+75+10 = 95, so the width is 117.
            oSize.Width = Math.Max(Math.Max(mcItemSpace + _
                                            iImageBox.Width + _
                                            mcItemSpace + _
                                            iTextBox.Width + _
                                            mcItemSpace, _
                                            iButtonBox.Width), _
                                   117)

            ' nAreaHeight already includes the space above and below the message. ButtonBox.Height
            ' adds the button height plus its bottom spacing. Example: a 32-pixel icon beside one
            ' 14-pixel text line gives 10+32+10 = 52, plus 23+10 = 85.
            oSize.Height = nAreaHeight + iButtonBox.Height

            ' The client size is set before the buttons are positioned, so an anchor copied from
            ' the template button cannot shift them afterwards.
            ClientSize = oSize

            ' ##########################################################################
            ' Locate button box
            ' ##########################################################################

            oLocation.X = (oSize.Width - iButtonBox.Width) \ 2
            ' The button row starts directly below the message area and is centred horizontally.
            ' ButtonBox.Show adds the left spacing before the first button.
            oLocation.Y = nAreaHeight

        ElseIf iOrientation = Orientation.Vertical Then
            ' In vertical layout the buttons form a column to the right of icon and text. There is
            ' no trailing space after the text; ButtonBox.Show adds the top spacing for the
            ' column.
            nAreaWidth = mcItemSpace + iImageBox.Width + mcItemSpace + iTextBox.Width

            oSize.Width = nAreaWidth + iButtonBox.Width

            oSize.Height = Math.Max(nAreaHeight, iButtonBox.Height)

            ClientSize = oSize

            ' ##########################################################################
            ' Locate button box
            ' ##########################################################################

            oLocation.X = nAreaWidth
            oLocation.Y = 0

        Else
            Log.Debug.Fail("Unknown orientation of button box", "")
        End If

        iButtonBox.Show(oLocation)

        ' ##########################################################################
        ' Now locate image and text boxes (icon and message text)
        ' ##########################################################################
        oImage.Text = ""   ' remove alternative defined in designer
        ' The image label is sized exactly to the image, so the text position below depends only
        ' on the image width.
        oImage.ClientSize = iImageBox
        oImage.Location = New Point(mcItemSpace, mcItemSpace)

        ' The text label is as tall as the taller of icon and text. With the MiddleLeft alignment
        ' from the designer, a single short line is centred vertically beside the icon.
        oText.ClientSize = New Size(iTextBox.Width, Math.Max(iImageBox.Height, iTextBox.Height))
        oText.Location = New Point(mcItemSpace + _
                                   iImageBox.Width + _
                                   mcItemSpace, _
                                   mcItemSpace)

    End Sub

    ''' <summary>
    ''' Add button labels and return values.
    ''' </summary>
    ''' <param name="iButtons"></param>
    ''' <param name="cButtonBox"></param>
    Private Shared Sub FillDefaultButtons(ByVal iButtons As MessageBoxButtons, _
                                          ByVal cButtonBox As ButtonBox)
        ' Adding first and relabelling afterwards keeps the DialogResult of each button
        ' independent of the localized text. The order of Add calls here sets the on-screen order
        ' and the meaning of Button1 to Button3.
        Select Case iButtons
            Case MessageBoxButtons.AbortRetryIgnore
                cButtonBox.Add(DialogResult.Abort)
                cButtonBox.Add(DialogResult.Retry)
                cButtonBox.Add(DialogResult.Ignore)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("ZZM", "Abort")
                cButtonBox.GetButton(1).Text = QDgGlobal.TextPool("ZZL", "Retry")
                cButtonBox.GetButton(2).Text = QDgGlobal.TextPool("560", "Ignore")
            Case MessageBoxButtons.OK
                cButtonBox.Add(DialogResult.OK)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("ZZO", "OK")
            Case MessageBoxButtons.OKCancel
                cButtonBox.Add(DialogResult.OK)
                cButtonBox.Add(DialogResult.Cancel)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("ZZO", "OK")
                cButtonBox.GetButton(1).Text = QDgGlobal.TextPool("ZZN", "Cancel")
            Case MessageBoxButtons.RetryCancel
                cButtonBox.Add(DialogResult.Retry)
                cButtonBox.Add(DialogResult.Cancel)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("ZZL", "Retry")
                cButtonBox.GetButton(1).Text = QDgGlobal.TextPool("ZZN", "Cancel")
            Case MessageBoxButtons.YesNo
                cButtonBox.Add(DialogResult.Yes)
                cButtonBox.Add(DialogResult.No)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("134", "Yes")
                cButtonBox.GetButton(1).Text = QDgGlobal.TextPool("135", "No")
            Case MessageBoxButtons.YesNoCancel
                cButtonBox.Add(DialogResult.Yes)
                cButtonBox.Add(DialogResult.No)
                cButtonBox.Add(DialogResult.Cancel)
                cButtonBox.GetButton(0).Text = QDgGlobal.TextPool("134", "Yes")
                cButtonBox.GetButton(1).Text = QDgGlobal.TextPool("135", "No")
                cButtonBox.GetButton(2).Text = QDgGlobal.TextPool("ZZN", "Cancel")
        End Select

    End Sub

    ''' <summary>
    ''' We decided not to use the icons from the shell32.dll; they pointed to emulated icons
    ''' available in this dll. They look too different from what the end user is used to see.
    ''' </summary>
    Private Function GetImage(ByVal iMessageBoxIcon As MessageBoxIcon) As Image
        Dim soundIndex As Integer = -1
        Dim mysound As New SoundClass
        Const cs1 As String = "AppEvents\Schemes\Apps\.Default\"
        Const cs2 As String = "\.Current"
        Dim reg As RegistryKey = Nothing
        Dim filename As String

        ' ##########################################################################
        ' Play sound
        ' ##########################################################################
        Select Case iMessageBoxIcon
            ' soundIndex is also the index into oImageList, so the images must stay in the order
            ' Hand, Exclamation, Asterisk, Question. Error and Stop share the value of Hand,
            ' Warning that of Exclamation, and Information that of Asterisk, so they take the same
            ' branches.
            Case MessageBoxIcon.Hand
                soundIndex = 0
                reg = Registry.CurrentUser.OpenSubKey(cs1 & "SystemHand" & cs2)

            Case MessageBoxIcon.Exclamation
                soundIndex = 1
                reg = Registry.CurrentUser.OpenSubKey(cs1 & "SystemExclamation" & cs2)

            Case MessageBoxIcon.Asterisk
                soundIndex = 2
                reg = Registry.CurrentUser.OpenSubKey(cs1 & "SystemAsterisk" & cs2)

            Case MessageBoxIcon.Question
                soundIndex = 3
                reg = Registry.CurrentUser.OpenSubKey(cs1 & "SystemQuestion" & cs2)

        End Select

        ' A missing registry key only skips the sound; the icon is still returned.
        ' MessageBoxIcon.None takes the Else branch: a plain beep and a 1x1 bitmap, so the layout
        ' keeps a one-pixel image slot.
        If soundIndex >= 0 Then
            If reg IsNot Nothing Then
                filename = CType(reg.GetValue(""), String)
                reg.Close()
                mysound.PlaySoundFile(filename)
            End If
            Return oImageList.Images(soundIndex)
        Else
            Beep()
            Return New Bitmap(1, 1)
        End If

    End Function

    ''' <summary>
    ''' Plays sound files with the Windows multimedia API.
    ''' </summary>
    Public Class SoundClass

        ''' <summary>
        ''' Binding to the Windows multimedia PlaySound function.
        ''' </summary>
        Public Declare Auto Function PlaySound _
            Lib "winmm.dll" Alias "PlaySound" ( _
               ByRef Name As String, _
               ByVal hmod As Integer, _
               ByVal flags As Integer) As Integer

        Public Const SND_SYNC As Integer = 0    ' play synchronously (default)
        Public Const SND_ASYNC As Integer = 1   ' play asynchronously
        Public Const SND_FILENAME As Integer = 131072
        Public Const SND_RESOURCE As Integer = 262148

        Public Sub PlaySoundFile(ByVal filename As String)
            ' ##########################################################################
            ' Play sound
            ' ##########################################################################
            PlaySound(filename, 0, SND_ASYNC + SND_FILENAME)
        End Sub

    End Class


    ''' <summary>
    ''' Shows a set of sample messages, each with the standard message box and with this dialog.
    ''' </summary>
    Public Shared Function SelfTest() As Boolean

        ' Each case is shown first with the standard MessageBox and then with this dialog, for
        ' side-by-side comparison. The options value is passed only to this dialog.
        Dim nOptions As MessageBoxOptions = MessageBoxOptions.DefaultDesktopOnly
        Dim sText As String
        Dim nButtons As MessageBoxButtons
        Dim nIcon As MessageBoxIcon
        Dim nDefaultButton As MessageBoxDefaultButton

        ' ##########################################################################
        ' One button, icon available for beep
        ' ##########################################################################

        sText = "Test"
        nButtons = MessageBoxButtons.OK
        nIcon = MessageBoxIcon.Asterisk
        nDefaultButton = MessageBoxDefaultButton.Button1

        System.Windows.Forms.MessageBox.Show(sText, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Text in one row, three buttons, image available
        ' ##########################################################################

        Dim sText2 = "Test of more than one word"
        nButtons = MessageBoxButtons.AbortRetryIgnore
        nIcon = MessageBoxIcon.Hand
        nDefaultButton = MessageBoxDefaultButton.Button2

        System.Windows.Forms.MessageBox.Show(sText2, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText2, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in two rows, two buttons, image available
        ' ##########################################################################

        Dim sText3 = "Query was changed! The next operation will delete it, do you want to save it first?"
        nButtons = MessageBoxButtons.OKCancel
        nIcon = MessageBoxIcon.Exclamation
        nDefaultButton = MessageBoxDefaultButton.Button2

        System.Windows.Forms.MessageBox.Show(sText3, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText3, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Short text in one row, two buttons, image available 
        ' ##########################################################################

        Dim sText4 = "Short"
        nButtons = MessageBoxButtons.RetryCancel
        nIcon = MessageBoxIcon.Hand
        nDefaultButton = MessageBoxDefaultButton.Button1

        System.Windows.Forms.MessageBox.Show(sText4, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText4, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in two rows, two buttons, image available 
        ' ##########################################################################

        Dim sText5 As String = "Little bit longer..."
        nButtons = MessageBoxButtons.YesNo
        nIcon = MessageBoxIcon.Asterisk
        nDefaultButton = MessageBoxDefaultButton.Button2

        System.Windows.Forms.MessageBox.Show(sText5, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText5, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in several rows, three buttons, no icon
        ' ##########################################################################

        Dim sText6 As String = QDgGlobal.GetFileFromResources("AlphaWarning.txt").ReadToEnd
        ' This case has no icon and uses Button3 as default, exercising the beep path and the
        ' third-button index.
        nButtons = MessageBoxButtons.YesNoCancel
        nIcon = MessageBoxIcon.None
        nDefaultButton = MessageBoxDefaultButton.Button3

        System.Windows.Forms.MessageBox.Show(sText6, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText6, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in three rows, three buttons, image available 
        ' ##########################################################################

        Dim sText7 As String = "Just a " + vbCrLf + _
                               " three line " + vbCrLf + _
                               "Text..."

        nButtons = MessageBoxButtons.YesNoCancel
        nIcon = MessageBoxIcon.Question
        nDefaultButton = MessageBoxDefaultButton.Button2

        System.Windows.Forms.MessageBox.Show(sText7, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText7, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in two rows, three buttons, image available 
        ' ##########################################################################

        Dim sText8 As String = "And here are two again little bit longer lines" + vbCrLf + _
                               "of a text which completely means nothing"

        nButtons = MessageBoxButtons.YesNoCancel
        nIcon = MessageBoxIcon.Hand
        nDefaultButton = MessageBoxDefaultButton.Button1

        System.Windows.Forms.MessageBox.Show(sText8, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText8, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Long text in one very long line, three buttons, image available 
        ' ##########################################################################

        Dim sText9 As String = "This is a very long line without any line breaks in the string. " + _
                               "We want to see how word wrapping works and if it looks good!"

        nButtons = MessageBoxButtons.YesNoCancel
        nIcon = MessageBoxIcon.Exclamation
        nDefaultButton = MessageBoxDefaultButton.Button2

        System.Windows.Forms.MessageBox.Show(sText9, _
                        "Test", _
                        nButtons, _
                        nIcon, _
                        nDefaultButton)

        Show(sText9, _
             "Test", _
             nButtons, _
             nIcon, _
             nDefaultButton, _
             nOptions)

        ' ##########################################################################
        ' Everything has been shown.
        ' ##########################################################################

        Return True

    End Function

#End Region

End Class

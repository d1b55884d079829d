' Stands in for the outside library's code editor control, as far as a one-line formula editor
' needs it: it draws its text with a caret, a marked selection and red underlines, and maps mouse
' points to text positions. Its configuration (fonts of the language and lexems) is kept.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Edit.Enums
    Public Enum UnderlineStyle
        Solid = 0
        Wave = 5
    End Enum

    Public Enum UnderlineWeight
        Thin = 0
        Thick = 1
    End Enum
End Namespace

Namespace Syncfusion.Windows.Forms.Edit.Utils
    ''' <summary>A place in the text: line and column, both from 1.</summary>
    Public Class CoordinatePoint
        Public ReadOnly Line As Integer
        Public ReadOnly Column As Integer
        Public Sub New(ByVal iLine As Integer, ByVal iColumn As Integer)
            Line = iLine
            Column = iColumn
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Edit.Interfaces
    Public Interface ISnippetFormat
        ReadOnly Property UnderlineColor() As Color
    End Interface
End Namespace

Namespace Syncfusion.Windows.Forms.Edit.Implementation.Parser
    Public Class LexemParser
        Public Function GetCoordinatePoint(ByVal iLine As Integer, ByVal iColumn As Integer) As Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint
            Return New Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint(iLine, iColumn)
        End Function
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Edit.Implementation.Config
    Public Class ConfigFormat
        Public Font As Font
    End Class

    Public Class ConfigLexem
        Public ReadOnly Format As New ConfigFormat()
    End Class

    Public Class ConfigLanguage
        Public ReadOnly Name As String
        Public ReadOnly Format As New ConfigFormat()
        Public ReadOnly Lexems As New List(Of ConfigLexem)
        Public Sub New(ByVal iName As String)
            Name = iName
        End Sub
    End Class

    ''' <summary>The languages of an editor, read from an XML stream (their names only).</summary>
    Public Class Config
        Private mLanguages As New List(Of ConfigLanguage)
        Private mDefault As New ConfigLanguage("default_language")

        Public ReadOnly Property DefaultLanguage() As ConfigLanguage
            Get
                Return mDefault
            End Get
        End Property

        Public Function Find(ByVal iName As String) As ConfigLanguage
            For Each lLanguage As ConfigLanguage In mLanguages
                If String.Equals(lLanguage.Name, iName, StringComparison.OrdinalIgnoreCase) Then Return lLanguage
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Only the name attribute of each language element is read, so fonts, formats and lexems
        ''' written in the stream are dropped; the library's configuration loads those definitions
        ''' too.
        ''' </summary>
        Public Sub Open(ByVal iStream As System.IO.Stream)
            Dim lDocument As New System.Xml.XmlDocument()
            lDocument.Load(iStream)
            For Each lNode As System.Xml.XmlNode In lDocument.GetElementsByTagName("language")
                Dim lName As System.Xml.XmlAttribute = lNode.Attributes("name")
                If lName IsNot Nothing AndAlso Find(lName.Value) Is Nothing Then mLanguages.Add(New ConfigLanguage(lName.Value))
            Next
        End Sub

        Friend Sub SetDefault(ByVal iLanguage As ConfigLanguage)
            mDefault = iLanguage
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Edit

    Public Class StatusBarPanelSettings
        Public MinWidth As Integer
        Public AutoSize As Boolean
    End Class

    Public Class StatusBarSettings
        Public ReadOnly StatusPanel As New StatusBarPanelSettings()
        Public ReadOnly TextPanel As New StatusBarPanelSettings()
        Public Visible As Boolean
    End Class

    ''' <summary>A one-line text view with caret, selection and underlines.</summary>
    Public Class EditControl
        Inherits UserControl
        Implements ISupportInitialize

        Private Class Underline
            Public Start As Integer
            Public [End] As Integer
            Public Color As Color
        End Class

        Private Class UnderlineFormat
            Implements Syncfusion.Windows.Forms.Edit.Interfaces.ISnippetFormat
            Private mColor As Color
            Public Sub New(ByVal iColor As Color)
                mColor = iColor
            End Sub
            Public ReadOnly Property UnderlineColor() As Color Implements Syncfusion.Windows.Forms.Edit.Interfaces.ISnippetFormat.UnderlineColor
                Get
                    Return mColor
                End Get
            End Property
        End Class

        Private mText As String = ""
        Private mCaret As Integer
        Private mSelStart As Integer = -1
        Private mSelEnd As Integer = -1
        Private mUnderlines As New List(Of Underline)
        Private mConfig As New Syncfusion.Windows.Forms.Edit.Implementation.Config.Config()
        Private mParser As New Syncfusion.Windows.Forms.Edit.Implementation.Parser.LexemParser()
        Private mWordWrap As Boolean
        Private mEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

        Public ReadOnly StatusBarSettings As New StatusBarSettings()
        ''' <summary>
        ''' These settings, down to ShowIndicatorMargin, are only stored and nothing here reads
        ''' them; the library draws line numbers, margins, scrollers and splitters when they are on.
        ''' </summary>
        Public ShowOutliningCollapsers As Boolean
        Public ShowLineNumbers As Boolean
        Public ShowSelectionMargin As Boolean
        Public ShowHorizontalScroller As Boolean
        Public ShowHorizontalSplitters As Boolean
        Public ShowVerticalSplitters As Boolean
        Public SaveOnClose As Boolean
        Public LoadConfigFile As Boolean = True
        Public ContextMenuEnabled As Boolean = True
        Public DropAllFiles As Boolean
        Public FileExtensions As String()
        Public ShowIndicatorMargin As Boolean
        ''' <summary>The text is shown only here; the formula editor changes it through the program.</summary>
        Public [ReadOnly] As Boolean

        Public Sub New()
            DoubleBuffered = True
            BackColor = SystemColors.Window
            BorderStyle = BorderStyle.Fixed3D
            SetStyle(ControlStyles.Selectable, True)
            Cursor = Cursors.IBeam
        End Sub

        ''' <summary>
        ''' Only repaints: the text is always drawn on one line here, while the library wraps long
        ''' lines when this is set.
        ''' </summary>
        Public Property WordWrap() As Boolean
            Get
                Return mWordWrap
            End Get
            Set(ByVal Value As Boolean)
                mWordWrap = Value
                Invalidate()
            End Set
        End Property

        ''' <summary>The text; setting it drops the underlines and the selection.</summary>
        Public Overrides Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal Value As String)
                mText = If(Value, "")
                mUnderlines.Clear()
                mSelStart = -1
                mSelEnd = -1
                mCaret = Math.Min(mCaret, mText.Length)
                Invalidate()
                OnTextChanged(EventArgs.Empty)
            End Set
        End Property

        Public Property Configurator() As Syncfusion.Windows.Forms.Edit.Implementation.Config.Config
            Get
                Return mConfig
            End Get
            Set(ByVal Value As Syncfusion.Windows.Forms.Edit.Implementation.Config.Config)
                mConfig = If(Value, New Syncfusion.Windows.Forms.Edit.Implementation.Config.Config())
            End Set
        End Property

        Public ReadOnly Property Parser() As Object
            Get
                Return mParser
            End Get
        End Property

        ''' <summary>Uses the named language of the configuration (or keeps the default).</summary>
        Public Sub ApplyConfiguration(ByVal iName As String)
            Dim lLanguage As Syncfusion.Windows.Forms.Edit.Implementation.Config.ConfigLanguage = mConfig.Find(iName)
            If lLanguage IsNot Nothing Then mConfig.SetDefault(lLanguage)
            If mConfig.DefaultLanguage.Format.Font IsNot Nothing Then Font = mConfig.DefaultLanguage.Format.Font
        End Sub

        ''' <summary>
        ''' The encoding is kept but never used, since this stub neither loads nor saves files.
        ''' </summary>
        Public Sub SetEncoding(ByVal iEncoding As System.Text.Encoding)
            mEncoding = iEncoding
        End Sub

        ''' <summary>The caret: X the column from 1, Y the line from 1.</summary>
        Public Property CurrentPosition() As Point
            Get
                ' Y is always 1 and the setter ignores it: this stub holds a single line, unlike
                ' the library's multi-line editor.
                Return New Point(mCaret + 1, 1)
            End Get
            Set(ByVal Value As Point)
                mCaret = Math.Max(0, Math.Min(mText.Length, Value.X - 1))
                Invalidate()
            End Set
        End Property

        ''' <summary>Marks the text from column iStartColumn up to iEndColumn (columns from 1).</summary>
        Public Sub SetSelection(ByVal iStartColumn As Integer, ByVal iStartLine As Integer, ByVal iEndColumn As Integer, ByVal iEndLine As Integer)
            ' The line arguments are ignored and only the columns count, as the stub has a single
            ' line.
            mSelStart = Math.Max(0, Math.Min(mText.Length, iStartColumn - 1))
            mSelEnd = Math.Max(0, Math.Min(mText.Length, iEndColumn - 1))
            If mSelEnd < mSelStart Then
                Dim lSwap As Integer = mSelStart
                mSelStart = mSelEnd
                mSelEnd = lSwap
            End If
            Invalidate()
        End Sub

        Public Sub StopSelection()
            SelectionCancel()
        End Sub

        Public Sub SelectionCancel()
            mSelStart = -1
            mSelEnd = -1
            Invalidate()
        End Sub

        ''' <summary>
        ''' Style and weight are dropped: every underline is painted as the same thin zigzag in its
        ''' colour, while the library draws the chosen style and weight.
        ''' </summary>
        Public Function RegisterUnderlineFormat(ByVal iColor As Color, ByVal iStyle As Syncfusion.Windows.Forms.Edit.Enums.UnderlineStyle, ByVal iWeight As Syncfusion.Windows.Forms.Edit.Enums.UnderlineWeight) As Syncfusion.Windows.Forms.Edit.Interfaces.ISnippetFormat
            Return New UnderlineFormat(iColor)
        End Function

        Public Sub SetUnderline(ByVal iStart As Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint, ByVal iEnd As Syncfusion.Windows.Forms.Edit.Utils.CoordinatePoint, ByVal iFormat As Syncfusion.Windows.Forms.Edit.Interfaces.ISnippetFormat)
            Dim lUnderline As New Underline()
            lUnderline.Start = Math.Max(0, iStart.Column - 1)
            lUnderline.End = Math.Max(lUnderline.Start, iEnd.Column - 1)
            lUnderline.Color = If(iFormat Is Nothing, Color.Red, iFormat.UnderlineColor)
            mUnderlines.Add(lUnderline)
            Invalidate()
        End Sub

        Private Function TextOrigin() As Point
            Return New Point(2, Math.Max(1, (ClientSize.Height - Font.Height) \ 2))
        End Function

        Private Function XOfIndex(ByVal iGraphics As Graphics, ByVal iIndex As Integer) As Integer
            If iIndex <= 0 Then Return TextOrigin().X
            Dim lSize As Size = TextRenderer.MeasureText(iGraphics, mText.Substring(0, Math.Min(iIndex, mText.Length)), Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
            Return TextOrigin().X + lSize.Width
        End Function

        ''' <summary>The text position at a point: X the caret index the point is nearest to (it may lie past the text's end), Y 1.</summary>
        Public Function PointToVirtualPosition(ByVal iPoint As Point) As Point
            Using lGraphics As Graphics = CreateGraphics()
                Dim lIndex As Integer = 0
                While lIndex < mText.Length
                    Dim lMiddle As Integer = (XOfIndex(lGraphics, lIndex) + XOfIndex(lGraphics, lIndex + 1)) \ 2
                    If iPoint.X < lMiddle Then Exit While
                    lIndex += 1
                End While
                If lIndex = mText.Length AndAlso mText.Length > 0 Then
                    Dim lCharWidth As Integer = Math.Max(1, (XOfIndex(lGraphics, mText.Length) - TextOrigin().X) \ mText.Length)
                    lIndex += Math.Max(0, (iPoint.X - XOfIndex(lGraphics, mText.Length)) \ lCharWidth)
                End If
                Return New Point(lIndex, 1)
            End Using
        End Function

        ''' <summary>As PointToVirtualPosition, but never past the text's end.</summary>
        Public Function PointToPhysicalPosition(ByVal iPoint As Point) As Point
            Dim lVirtual As Point = PointToVirtualPosition(iPoint)
            Return New Point(Math.Min(lVirtual.X, mText.Length), 1)
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim lOrigin As Point = TextOrigin()
            If mSelStart >= 0 AndAlso mSelEnd > mSelStart Then
                Dim lLeft As Integer = XOfIndex(e.Graphics, mSelStart)
                Dim lRight As Integer = XOfIndex(e.Graphics, mSelEnd)
                e.Graphics.FillRectangle(SystemBrushes.Highlight, lLeft, lOrigin.Y, lRight - lLeft, Font.Height)
            End If
            TextRenderer.DrawText(e.Graphics, mText, Font, lOrigin, If(Enabled, ForeColor, SystemColors.GrayText), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix)
            For Each lUnderline As Underline In mUnderlines
                Dim lLeft As Integer = XOfIndex(e.Graphics, lUnderline.Start)
                Dim lRight As Integer = XOfIndex(e.Graphics, lUnderline.End)
                Dim lY As Integer = lOrigin.Y + Font.Height
                Using lPen As New Pen(lUnderline.Color)
                    For lX As Integer = lLeft To lRight - 2 Step 2
                        e.Graphics.DrawLine(lPen, lX, lY + If((lX \ 2) Mod 2 = 0, 0, 1), lX + 2, lY + If((lX \ 2) Mod 2 = 0, 1, 0))
                    Next
                End Using
            Next
            If Focused Then
                Dim lX As Integer = XOfIndex(e.Graphics, mCaret)
                e.Graphics.DrawLine(SystemPens.WindowText, lX, lOrigin.Y, lX, lOrigin.Y + Font.Height)
            End If
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Focus()
            MyBase.OnMouseDown(e)
        End Sub

        ''' <summary>
        ''' Arrow, Home and End keys reach the control, but no key handler moves the caret or
        ''' changes the text; the library's editor moves the caret and takes typing unless it is
        ''' read-only.
        ''' </summary>
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Select Case keyData And Keys.KeyCode
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Home, Keys.End
                    Return True
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

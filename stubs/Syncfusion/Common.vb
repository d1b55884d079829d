' Stands in for the outside controls library's shared parts: brushes and drawing helpers, the
' advanced button, the tooltip label, the byte-stream type converter, the property-changed
' arguments and the list that tells of its changes.
Imports System.ComponentModel

Namespace Syncfusion.Collections

    ''' <summary>An ArrayList that raises CollectionChanged after each change.</summary>
    Public Class ArrayListExt
        Inherits ArrayList

        Public Event CollectionChanged As CollectionChangeEventHandler

        Private Sub Changed(ByVal iAction As CollectionChangeAction, ByVal iElement As Object)
            RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(iAction, iElement))
        End Sub

        Public Overrides Function Add(ByVal value As Object) As Integer
            Add = MyBase.Add(value)
            Changed(CollectionChangeAction.Add, value)
        End Function

        Public Overrides Sub AddRange(ByVal c As ICollection)
            MyBase.AddRange(c)
            Changed(CollectionChangeAction.Refresh, Nothing)
        End Sub

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            MyBase.Insert(index, value)
            Changed(CollectionChangeAction.Add, value)
        End Sub

        Public Overrides Sub Remove(ByVal obj As Object)
            MyBase.Remove(obj)
            Changed(CollectionChangeAction.Remove, obj)
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            Dim lElement As Object = Me(index)
            MyBase.RemoveAt(index)
            Changed(CollectionChangeAction.Remove, lElement)
        End Sub

        Public Overrides Sub Clear()
            MyBase.Clear()
            Changed(CollectionChangeAction.Refresh, Nothing)
        End Sub
    End Class

End Namespace

Namespace Syncfusion.ComponentModel

    Public Enum PropertyChangeEffect
        PropertyNotification = 0
    End Enum

    Public Class SyncfusionPropertyChangedEventArgs
        Inherits System.ComponentModel.PropertyChangedEventArgs
        Public ReadOnly Effect As PropertyChangeEffect
        Public ReadOnly OldValue As Object
        Public ReadOnly NewValue As Object
        Public Sub New(ByVal iEffect As PropertyChangeEffect, ByVal iName As String, ByVal iOldValue As Object, ByVal iNewValue As Object)
            MyBase.New(iName)
            Effect = iEffect
            OldValue = iOldValue
            NewValue = iNewValue
        End Sub
    End Class

    ''' <summary>Shows an object's properties for editing and turns serializable values into bytes and back.</summary>
    Public Class ByteStreamTypeConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
            If destinationType Is GetType(Byte()) Then Return True
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

        Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(Byte()) Then Return True
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
            If destinationType Is GetType(Byte()) AndAlso value IsNot Nothing AndAlso value.GetType().IsSerializable Then
                Using lStream As New System.IO.MemoryStream()
                    Dim lFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    lFormatter.Serialize(lStream, value)
                    Return lStream.ToArray()
                End Using
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            If TypeOf value Is Byte() Then
                Using lStream As New System.IO.MemoryStream(CType(value, Byte()))
                    Dim lFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                    Return lFormatter.Deserialize(lStream)
                End Using
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

End Namespace

Namespace Syncfusion.Drawing

    ''' <summary>Gradient directions; 3 (written as a number by one designer) is the backward diagonal.</summary>
    Public Enum GradientStyle
        None = 0
        Horizontal = 1
        Vertical = 2
        BackwardDiagonal = 3
    End Enum

    Public Enum PatternStyle
        None = 0
        Percent50 = 1
    End Enum

    ''' <summary>A fill: one colour, or a gradient between two.</summary>
    Public Class BrushInfo
        Public ReadOnly Style As GradientStyle
        Public ReadOnly BackColor As Color
        Public ReadOnly ForeColor As Color

        Public Sub New()
            BackColor = Color.Empty
        End Sub

        Public Sub New(ByVal iColor As Color)
            BackColor = iColor
        End Sub

        Public Sub New(ByVal iStyle As GradientStyle, ByVal iForeColor As Color, ByVal iBackColor As Color)
            Style = iStyle
            ForeColor = iForeColor
            BackColor = iBackColor
        End Sub

        ''' <summary>Fills a rectangle with this brush (an empty brush leaves it).</summary>
        Public Sub Fill(ByVal iGraphics As Graphics, ByVal iRect As Rectangle)
            If iRect.Width <= 0 OrElse iRect.Height <= 0 Then Return
            If Style = GradientStyle.None OrElse ForeColor.IsEmpty Then
                If BackColor.IsEmpty Then Return
                Using lBrush As New SolidBrush(BackColor)
                    iGraphics.FillRectangle(lBrush, iRect)
                End Using
                Return
            End If
            Dim lMode As Drawing2D.LinearGradientMode
            Select Case Style
                Case GradientStyle.Horizontal : lMode = Drawing2D.LinearGradientMode.Horizontal
                Case GradientStyle.Vertical : lMode = Drawing2D.LinearGradientMode.Vertical
                Case Else : lMode = Drawing2D.LinearGradientMode.BackwardDiagonal
            End Select
            Using lBrush As New Drawing2D.LinearGradientBrush(iRect, ForeColor, BackColor, lMode)
                iGraphics.FillRectangle(lBrush, iRect)
            End Using
        End Sub
    End Class

    Public Class BrushPaint
        Public Shared Sub FillRectangle(ByVal iGraphics As Graphics, ByVal iRect As Rectangle, ByVal iBrush As BrushInfo)
            If iBrush IsNot Nothing Then iBrush.Fill(iGraphics, iRect)
        End Sub

        Public Shared Sub FillRectangle(ByVal iGraphics As Graphics, ByVal iRect As Rectangle, ByVal iPattern As PatternStyle, ByVal iForeColor As Color, ByVal iBackColor As Color)
            If iRect.Width <= 0 OrElse iRect.Height <= 0 Then Return
            If iPattern = PatternStyle.Percent50 Then
                Using lBrush As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent50, iForeColor, iBackColor)
                    iGraphics.FillRectangle(lBrush, iRect)
                End Using
            Else
                Using lBrush As New SolidBrush(iBackColor)
                    iGraphics.FillRectangle(lBrush, iRect)
                End Using
            End If
        End Sub
    End Class

    Public Class DrawingUtils
        ''' <summary>Draws a dashed frame round a control's client area.</summary>
        Public Shared Sub DrawDesignTimeBorder(ByVal iGraphics As Graphics, ByVal iControl As Control)
            Dim lRect As Rectangle = iControl.ClientRectangle
            lRect.Width -= 1
            lRect.Height -= 1
            Using lPen As New Pen(SystemColors.ControlDark)
                lPen.DashStyle = Drawing2D.DashStyle.Dash
                iGraphics.DrawRectangle(lPen, lRect)
            End Using
        End Sub

        ''' <summary>Moves a text colour towards the contrast of its background until they differ by iFactor.</summary>
        Public Shared Sub AdjustForeColorBrightnessForBackColor(ByRef ioForeColor As Color, ByVal iBackColor As Color, ByVal iFactor As Single)
            Dim lDifference As Single = Math.Abs(ioForeColor.GetBrightness() - iBackColor.GetBrightness())
            If lDifference >= iFactor * 0.5F Then Return
            If iBackColor.GetBrightness() > 0.5F Then ioForeColor = Color.Black Else ioForeColor = Color.White
        End Sub
    End Class

End Namespace

Namespace Syncfusion.Windows.Forms

    Public Enum VisualStyle
        [Default] = 0
        Office2003 = 1
    End Enum

    ''' <summary>Looks of a ButtonAdv; the designer's number 4 is Office2007.</summary>
    Public Enum ButtonAppearance
        [Classic] = 0
        Office2007 = 4
        Metro = 5
    End Enum

    ''' <summary>Border of a ButtonAdv; the designer's number 9 is Bump.</summary>
    Public Enum ButtonAdvBorderStyle
        [Default] = 0
        OfficeFlat = 1
        Bump = 9
    End Enum

    Public Enum PopupCloseType
        Deactivated = 0
    End Enum

    ''' <summary>A button with a flat or raised look.</summary>
    Public Class ButtonAdv
        Inherits Button
        Private mAppearance As ButtonAppearance
        Private mBorderStyle As ButtonAdvBorderStyle
        Private mIsMouseDown As Boolean
        Public UseVisualStyle As Boolean
        Public ComboEditBackColor As Color

        Public Property Appearance() As ButtonAppearance
            Get
                Return mAppearance
            End Get
            Set(ByVal Value As ButtonAppearance)
                mAppearance = Value
                ApplyLook()
            End Set
        End Property

        Public Property BorderStyleAdv() As ButtonAdvBorderStyle
            Get
                Return mBorderStyle
            End Get
            Set(ByVal Value As ButtonAdvBorderStyle)
                mBorderStyle = Value
                ApplyLook()
            End Set
        End Property

        Public Property IsMouseDown() As Boolean
            Get
                Return mIsMouseDown
            End Get
            Set(ByVal Value As Boolean)
                mIsMouseDown = Value
            End Set
        End Property

        ''' <summary>
        ''' Appearance and border style only choose the base button's FlatStyle: Flat for OfficeFlat
        ''' or Metro, Standard for everything else. So an Office2007 or Bump button looks like an
        ''' ordinary WinForms button here, whereas the library's ButtonAdv paints each of these
        ''' looks itself.
        ''' </summary>
        Private Sub ApplyLook()
            If mBorderStyle = ButtonAdvBorderStyle.OfficeFlat OrElse mAppearance = ButtonAppearance.Metro Then
                FlatStyle = FlatStyle.Flat
            Else
                FlatStyle = FlatStyle.Standard
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal mevent As MouseEventArgs)
            mIsMouseDown = True
            MyBase.OnMouseDown(mevent)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)
            mIsMouseDown = False
            MyBase.OnMouseUp(mevent)
        End Sub
    End Class

    ''' <summary>A small label for tooltips and help texts, with a BeforePopup that may cancel its showing.</summary>
    Public Class ToolTipAdv
        Inherits Label
        Private mBackground As Syncfusion.Drawing.BrushInfo
        Public RestrictWidth As Integer

        Public Event BeforePopup As CancelEventHandler

        Public Sub New()
            Visible = False
            AutoSize = True
            BackColor = SystemColors.Info
        End Sub

        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
            Get
                Return mBackground
            End Get
            Set(ByVal Value As Syncfusion.Drawing.BrushInfo)
                mBackground = Value
                If Value IsNot Nothing AndAlso Not Value.BackColor.IsEmpty Then BackColor = Value.BackColor
            End Set
        End Property

        ''' <summary>Shows the text at a point of its parent unless BeforePopup cancels.</summary>
        Public Sub ShowPopup(ByVal iLocation As Point)
            ' The tip is a Label inside its parent, so iLocation is taken in the parent's client
            ' coordinates and the tip is clipped to the parent. The library's ToolTipAdv is a
            ' component that shows its text in a popup window of its own.
            Dim lArgs As New CancelEventArgs()
            RaiseEvent BeforePopup(Me, lArgs)
            If lArgs.Cancel Then Return
            If RestrictWidth > 0 Then MaximumSize = New Size(RestrictWidth, 0)
            Location = iLocation
            Visible = True
            BringToFront()
        End Sub

        Public Sub HidePopup()
            Visible = False
        End Sub
    End Class

End Namespace

Option Strict On
Option Explicit On

''' <summary>
''' This class defines a disabled Transparent Control. 
''' The control is placed as part of QDuPropItemSpin 
''' and helps to display the "Multiple" value of an Architecture Text Property. 
''' </summary>
''' <remarks>This class is Application Core class</remarks>
Friend Class QDiTransparentControl
    Inherits System.Windows.Forms.Control

    'Property Variables
    Private mDisplayText As String = ""
    Private mDisplayColor As System.Drawing.Color = System.Drawing.SystemColors.Control
#Region " Properties "
    Public Property DisplayText() As String
        Get
            DisplayText = mDisplayText
        End Get
        Set(ByVal iValue As String)
            mDisplayText = iValue
        End Set
    End Property
    Public Property DisplayColor() As System.Drawing.Color
        Get
            DisplayColor = mDisplayColor
        End Get
        Set(ByVal iValue As System.Drawing.Color)
            mDisplayColor = iValue
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim lParams As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' WS_EX_TRANSPARENT makes the controls underneath paint first, so only the text drawn
            ' here covers them.
            lParams.ExStyle = lParams.ExStyle Or &H20   'WS_EX_TRANSPARENT
            Return lParams
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Left empty on purpose: painting a background would hide the controls beneath, which the
    ''' transparent style exposes.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Setting DisplayText or DisplayColor does not repaint by itself. The new value shows at the
    ''' next paint, drawn in the disabled style across the whole client area.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Using lFont As New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
            System.Windows.Forms.ControlPaint.DrawStringDisabled(e.Graphics, mDisplayText, _
            lFont, _
            mDisplayColor, New System.Drawing.RectangleF(0, 0, Width, Height), StringFormat.GenericDefault)
        End Using
    End Sub

End Class

' Container that can draw its own group label with a rule line and lays out its child controls
' through the oLayout object. The constructor builds the designer components and then binds
' oLayout to this container; GroupLayout, CanExtend and the LayoutExtension get, set and serialize
' members all forward to it, which gives each control that CanExtend accepts a LayoutExtension
' property in the designer. When GroupLabelDisplay is on, OnPaint draws the label and
' DisplayRectangle moves the client area below it so children do not overlap the text.
Imports System.ComponentModel


<ProvideProperty("LayoutExtension", GetType(Control))> _
Friend Class QDiGroupBox
    Implements IExtenderProvider

    Sub New()
        MyBase.New()

        InitializeComponent()

        OnNew()
    End Sub

    Private Sub OnNew()
        ' Binding happens only after InitializeComponent has built the components.
        oLayout.SetLayoutContainer(Me)
    End Sub

    Private mGroupTextColor As Color = Color.Transparent


    Private Function GetGroupTextColor() As Color
        ' Transparent marks the color as unset, so the label then follows ForeColor.
        If mGroupTextColor.Equals(Color.Transparent) Then
            Return Me.ForeColor
        Else
            Return mGroupTextColor
        End If
    End Function

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If GroupLabelDisplay Then
            Dim p As Pen = New Pen(SystemColors.ControlDark)
            Dim s As SolidBrush = New SolidBrush(GetGroupTextColor)
            ' The rule sits at half the font height plus 1, e.g. a 13 px font gives y 7.
            Dim n As Integer = (Me.Font.Height \ 2) + 1
            Dim a As Integer = e.Graphics.MeasureString(Me.Text, Me.Font).ToSize.Width

            e.Graphics.DrawString(Me.Text, Me.Font, s, 0, 0)


            ' Runs from the end of the measured text to 5 px short of the right edge; Math.Max
            ' keeps the end from going negative on very narrow boxes.
            e.Graphics.DrawLine(p, a, n, Math.Max((Me.Width - 5), 0), n)
            p.Dispose()
            s.Dispose()
        End If

        ' Base painting follows, so anything it draws lands over the label.
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(levent)
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' <summary>
    ' Extend the DisplayRectangle, if OnPaint draws the label
    ' </summary>
    ' <returns></returns>
    '
    ' 30. Jul 2003: new
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Overrides ReadOnly Property DisplayRectangle() As Rectangle
        Get
            Dim rect As Rectangle = MyBase.DisplayRectangle

            If GroupLabelDisplay Then
                ' Y is set to the font height, not offset from the base Y, e.g. a 100 px tall area
                ' with a 13 px font becomes Y 13, height 87.
                rect.Y = Me.Font.Height
                rect.Height = rect.Height - rect.Y
            End If
            Return rect
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' <summary>
    ' IA 194639/194719 last change in OnPaint,
    ' change of Font resize the control
    ' </summary>
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    <ComponentModel.Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' Repaints only on a real change.
            If Value <> MyBase.Text Then
                MyBase.Text = Value
                Me.Refresh()
            End If
        End Set
    End Property

    ' IA Variant Colors 16 Jan 06
    <Category("QDExtension"), _
    Description("Color of the group label")> _
    Public Property GroupTextColor() As Color
        Get
            Return mGroupTextColor
        End Get
        Set(ByVal value As Color)
            If Not value.Equals(mGroupTextColor) Then
                mGroupTextColor = value
                Me.Refresh()
            End If
        End Set
    End Property

    Private mGroupLabelDisplay As Boolean = False
    <DefaultValue(False), Category("QDExtension"), Description("Enables the displaying of group label text")> _
    Public Property GroupLabelDisplay() As Boolean
        Get
            Return mGroupLabelDisplay
        End Get
        Set(ByVal Value As Boolean)
            mGroupLabelDisplay = Value
            ' Layout comes first because DisplayRectangle depends on this flag, so children move
            ' before the repaint.
            Me.PerformLayout()
            Me.Refresh()
        End Set
    End Property

    ' 16 Jul 06 enable auto layout for this group
    <Category("QDExtension"), _
    Description("Auto layout this group"), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
     ComponentModel.TypeConverter(GetType(QDhLayoutBaseConverter))> _
    Public Property GroupLayout() As QDdLayoutBase
        Get
            Return oLayout
        End Get
        Set(ByVal Value As QDdLayoutBase)
            ' Copies the given layout's settings into the existing object instead of replacing it,
            ' so the container binding made in OnNew stays.
            oLayout.InitFromLayout(Value)
        End Set
    End Property

    Private Function ShouldSerializeGroupLayout() As Boolean
        ' Designer ShouldSerialize and Reset pair: the layout is written only when it differs from
        ' QDdLayoutBase.Empty.
        Return Not oLayout.Equals(QDdLayoutBase.Empty)
    End Function

    Private Sub ResetGroupLayout()
        oLayout.ResetLayout()
    End Sub

    Private Function CanExtend(ByVal iExtendee As Object) As Boolean Implements IExtenderProvider.CanExtend
        ' Decides which controls get the LayoutExtension property named in ProvideProperty.
        Return oLayout.CanExtend(iExtendee)
    End Function

    ' used to serialize attribute value 16012 (see compare report for details)
    ' I_8000_41208
    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
    Category("QDExtension"), Description("Specific layout information for this control")> _
    Public Function GetLayoutExtension(ByVal iControl As Control) As QDhLayoutExtension
        ' The designer finds these get, set and ShouldSerialize members by the LayoutExtension
        ' name; each forwards to oLayout.
        Return oLayout.GetLayoutExtension(iControl)
    End Function

    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), _
    Category("QDExtension"), Description("Specific layout information for this control")> _
    Public Sub SetLayoutExtension(ByVal iControl As Control, ByVal iValue As QDhLayoutExtension)
        oLayout.SetLayoutExtension(iControl, iValue)
    End Sub

    <EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Function ShouldSerializeLayoutExtension(ByVal iControl As Control) As Boolean
        Return oLayout.ShouldSerializeLayoutExtension(iControl)
    End Function

End Class

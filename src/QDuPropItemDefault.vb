' A check-box control that marks whether a property uses its default value. It raises
' DefaultChanged when its check state changes, except during an internal Reset. It paints a red
' tab behind its text. Its read-only state is combined with that of a QDuPropItemBase parent, and
' being read-only means being disabled. The shadowed Enabled, Checked, CheckState and ThreeState
' pass straight through to the base, so that they can implement the interface or be overridden.
Option Strict On
Option Explicit On

Friend Class QDuPropItemDefault
    Implements IQDPropItemDefault

    Private mReadOnly As Boolean
    ''' <summary>
    ''' This stays True only while Reset runs with an internal change, so that DefaultChanged is not
    ''' raised for changes the code makes itself.
    ''' </summary>
    Private mIsInternalChange As Boolean

    Public Sub New()
        MyBase.New()

        MyBase.ThemesEnabled = True

    End Sub

#Region "IQDQDPropItemDefault Implementation"
    Public Event DefaultChanged(ByVal iSender As Object, ByVal iEventArgs As com.sap.bi.et.QueryDesigner.QDaCheckedStateEventArgs) Implements com.sap.bi.et.QueryDesigner.IQDPropItemDefault.DefaultChanged
    Protected Sub OnDefaultChanged(ByVal e As QDaCheckedStateEventArgs)
        RaiseEvent DefaultChanged(Me, e)
    End Sub

    ''' <summary>
    ''' The property is hidden from the editor and from designer serialization, so the True set in
    ''' the constructor is what applies.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Overrides Property ThemesEnabled() As Boolean
        Get
            Return MyBase.ThemesEnabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.ThemesEnabled = Value
        End Set
    End Property

    Overridable Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Overridable Shadows Property [Checked]() As Boolean Implements com.sap.bi.et.QueryDesigner.IQDPropItemDefault.Checked
        Get
            Return MyBase.Checked
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Checked = Value
        End Set
    End Property

    Overridable Shadows Property CheckState() As System.Windows.Forms.CheckState Implements com.sap.bi.et.QueryDesigner.IQDPropItemDefault.CheckState
        Get
            Return MyBase.CheckState
        End Get
        Set(ByVal Value As System.Windows.Forms.CheckState)
            MyBase.CheckState = Value
        End Set
    End Property

    Shadows Property ThreeState() As Boolean Implements com.sap.bi.et.QueryDesigner.IQDPropItemDefault.ThreeState
        Get
            Return MyBase.ThreeState
        End Get
        Set(ByVal Value As Boolean)
            MyBase.ThreeState = Value
        End Set
    End Property

    Protected Overrides Sub OnCheckStateChanged(ByVal e As System.EventArgs)

        ' DefaultChanged is raised before the base handler, so its listeners run before any
        ' CheckStateChanged subscribers, and they receive the new Checked value.
        If Not mIsInternalChange Then
            OnDefaultChanged(New QDaCheckedStateEventArgs(Checked))
        End If
        MyBase.OnCheckStateChanged(e)
    End Sub
#End Region

    Public Function DefaultControl() As QDuPropItemDefault Implements com.sap.bi.et.QueryDesigner.IQDPropItemDefault.DefaultControl
        DefaultControl = Me
    End Function

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaintBackground(e)
        Dim lPen As Pen
        Dim lBackColor As Color = Color.Red
        Dim lWidth As Integer = Width
        Dim lhight As Integer = Height
        Dim lTextSize As Size = e.Graphics.MeasureString(Text, Font, Width).ToSize

        ' The tab is 3 px wider than the text. With text 40 px wide, the mark ends at 43 and the
        ' filled shape reaches x = 47 at its top-right corner.
        Dim lMarkEndx As Integer = lTextSize.Width + 3

        lPen = New Pen(lBackColor)
        e.Graphics.DrawLine(lPen, 0, 0, lWidth, 0)
        lPen.Dispose()
        ' These points trace a tab with cut corners: down the left edge, along the bottom to the
        ' mark end, up the right side and back along the top.
        Dim lPoints As Point() = {New Point(0, 0), _
                                  New Point(0, lhight - 2), _
                                  New Point(2, lhight), _
                                  New Point(lMarkEndx, lhight), _
                                  New Point(lMarkEndx + 2, lhight - 2), _
                                  New Point(lMarkEndx + 2, 2), _
                                  New Point(lMarkEndx + 4, 0), _
                                  New Point(2, 0)}
        Dim lBrush As Brush = New SolidBrush(lBackColor)
        Dim lPath As System.Drawing.Drawing2D.GraphicsPath = New System.Drawing.Drawing2D.GraphicsPath()
        lPath.AddLines(lPoints)
        e.Graphics.FillPath(lBrush, lPath)
        lPath.Dispose()
        lBrush.Dispose()
    End Sub


#Region "Read Only"

    Overridable Shadows Property [ReadOnly]() As Boolean
        Get
            Return mReadOnly

        End Get
        Set(ByVal Value As Boolean)
            ' Each set applies at once, so the enabled state always reflects the latest value.
            mReadOnly = Value
            UpdateReadOnly()
        End Set
    End Property

    <System.ComponentModel.Description("Sets or gets if changes are allowed to the value"), _
     System.ComponentModel.DefaultValue(False)> _
     Overridable Property DefaultReadOnly() As Boolean Implements IQDPropItemDefault.DefaultReadOnly
        Get
            DefaultReadOnly = [ReadOnly]
        End Get
        Set(ByVal Value As Boolean)
            [ReadOnly] = Value
        End Set
    End Property


    Private Sub UpdateReadOnly()
        ' When the parent is a property item, its read-only flag also counts. Otherwise only this
        ' control's own flag is used.
        If TypeOf Parent Is QDuPropItemBase Then
            UpdateReadOnly(CType(Parent, QDuPropItemBase))
        Else
            UpdateReadOnly([ReadOnly])
        End If
    End Sub

    Public Sub UpdateReadOnly(ByVal iContainer As QDuPropItemBase)
        ' The control is read-only if it or its container is: own False with container True
        ' disables it. The method is public so a container can push its own state down.
        UpdateReadOnly([ReadOnly] OrElse iContainer.ReadOnly)
    End Sub

    Protected Overridable Sub UpdateReadOnly(ByVal iReadOnly As Boolean)
        Dim lEnabled As Boolean = Not iReadOnly
        ' MyBase.Enabled is set directly, so overrides of the shadowed Enabled property do not
        ' take part.
        MyBase.Enabled = lEnabled
    End Sub

#End Region

    Public Sub Reset(ByVal iIsInternalChange As Boolean) Implements IQDPropItemDefault.Reset
        ' With iIsInternalChange True, unchecking raises no DefaultChanged. The flag is cleared
        ' afterwards so that later user changes notify listeners again.
        mIsInternalChange = iIsInternalChange

        Checked = False

        mIsInternalChange = False
    End Sub

End Class

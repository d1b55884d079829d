' One editable property row as a Windows Forms control: a label, a default check box (the local
' oDefault or a shared GlobalDefault) and a client control that subclasses supply through
' ClientControl and pValue. FromPropertyMulti loads a QDpPropertyMulti into the row and subscribes
' to its events, and ToPropertyMulti writes Value and IsDefault back. User edits flow through
' DataControlChanged, ResetDefault and OnChanged to the Changed event, while default-box clicks
' replace Value through CheckStateChangedHandler. BeginInit/EndInit mute change handling and
' capture the start value, and every change is bracketed by BeginInitCommand/EndInitCommand on the
' nearest IQDPropPageContainer. Property events that arrive off the UI thread are posted with
' BeginInvoke, and only while the form is visible.
Option Explicit On

Imports System.ComponentModel

Partial Friend Class QDuPropItemBase
    Implements ISupportInitialize

#Region "Nested Types"

    ''' <summary>
    ''' Signature of Changed; OnChanged passes this item as iSource together with the incoming event
    ''' args.
    ''' </summary>
    Public Delegate Sub ChangedEventHandler(ByVal iSource As Object, ByVal e As QDaEventArgs)

    ''' <summary>
    ''' Target type used to post VisibleRequestedMethod to the UI thread with BeginInvoke.
    ''' </summary>
    Public Delegate Sub VisibleRequestedDelegate()

    ''' <summary>
    ''' Target type used to post VisibleApplyMethod to the UI thread.
    ''' </summary>
    Public Delegate Sub VisibleApplyDelegate()

    ''' <summary>
    ''' Target type used to post MessageChangedMethod with the joined message text as its single
    ''' argument.
    ''' </summary>
    Public Delegate Sub MessageChangedDelegate(ByVal iString As String)

    ''' <summary>
    ''' GetEmptyValue maps each member to the QDgConstants.Values entry of the same meaning, and any
    ''' other value falls back to Emtpy.
    ''' </summary>
    Public Enum QDeEmptyValue
        NoDefaultDeterminable
        [Empty]
        AsInQuery
        AsInHierarchy
        ExpandAll
        FromInfoObject
        FromVariable
    End Enum
#End Region

#Region "Object Implementation"
    ''' <exclude/>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OnNew()
    End Sub
#End Region

#Region "Changed"
    ''' <summary>
    ''' Raised only from OnChanged, after all of its guards pass.
    ''' </summary>
    Public Event Changed As ChangedEventHandler

    ''' <exclude/>
    Protected Overridable Sub OnChanged(ByVal e As QDaEventArgs)
        ' Nothing happens while BeginInit is open, while the default-box handler is assigning
        ' Value, before FromPropertyMulti has bound a property, or when the logical Visible flag
        ' (mVisible, not the control's real visibility) is False.
        If Not pIsInitializing _
          AndAlso Not mDefaultClicked _
          AndAlso Not mProperty Is Nothing _
          AndAlso Me.Visible Then

            ' A user edit clears the bound property's messages, so old validation text does not
            ' outlive the value it was about; pIsError keeps them.
            If Not pIsError _
              AndAlso Not mProperty Is Nothing Then

                mProperty.Messages.Clear()
            End If

            ' PreventChangedEvent mutes only the event; the message clearing above still runs.
            If Not PreventChangedEvent Then
                RaiseEvent Changed(Me, e)
            End If

        End If
    End Sub

    Private mPreventChangedEvent As Boolean = False
    Property PreventChangedEvent() As Boolean
        Get
            Return mPreventChangedEvent
        End Get
        Set(ByVal Value As Boolean)
            mPreventChangedEvent = Value
        End Set
    End Property

#End Region

#Region "Default"
    ' Aspekte
    ' IsDefault = DefaultControl.CheckState()
    ' ValueDefualt = aktueller Initialwert

    Private WithEvents mDefaultControl As IQDPropItemDefault
    ''' <summary>
    ''' Global options; WithEvents lets OptionChangedHandler relayout when the colour or draw style
    ''' changes.
    ''' </summary>
    Private WithEvents mOptions As QDbOptions
    ''' <summary>
    ''' Set only by FromPropertyMulti; WithEvents wires RedisplayNecessaryHandler to whichever
    ''' property is currently bound.
    ''' </summary>
    Protected WithEvents mProperty As QDpPropertyMulti

    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil

    ''' <summary>
    ''' Cached copy of mOptions.DrawStyle, refreshed by UpdateColoring and read by OnPaint.
    ''' </summary>
    Private mDefaultStyles As QDeDefaultStyles
    Private mGroupRendering As Boolean
    ''' <summary>
    ''' Set True only when UpdateColoring picks the Custom style under GroupRendering, and cleared
    ''' by ColoringNone; OnPaint draws the custom frame only while it is True.
    ''' </summary>
    Private mOwnerDrawInternal As Boolean
    ''' <summary>
    ''' True only while CheckStateChangedHandler assigns Value, so the resulting OnChanged and
    ''' ResetDefault calls are skipped and the default box is not reset by its own change.
    ''' </summary>
    Private mDefaultClicked As Boolean

    Public ReadOnly Property [Property]() As QDpPropertyMulti
        Get
            Return mProperty
        End Get
    End Property
#End Region

#Region "OnNew"
    ''' <summary>
    ''' Runs after InitializeComponent because it reads oDefault; it starts with the local default
    ''' box, the global options colours and an empty original-value snapshot.
    ''' </summary>
    Private Sub OnNew()
        mDefaultControl = oDefault
        mOptions = QDgGlobal.Options
        BackColor = mOptions.PropertyColor
        mDefaultStyles = mOptions.DrawStyle
        mOriginalValue = ""
        mVisible = MyBase.Visible
    End Sub
#End Region

    ''' <summary>
    ''' Subclasses return their editing control; when it is Nothing, UpdateLayout and UpdateReadOnly
    ''' leave the client alone.
    ''' </summary>
    Protected Overridable Function ClientControl() As System.Windows.Forms.Control
        Return Nothing
    End Function

    ''' <summary>
    ''' Return True when the client control draws the label text itself; the Text setter then hides
    ''' oLabel.
    ''' </summary>
    Protected Overridable Function ClientRendersLabel(ByVal iText As String) As Boolean
        Return False
    End Function

#Region "DataControlChanged"
    ''' <exclude/>
    Protected Overridable Sub DataControlChanged(ByVal iIsInternalChange As Boolean)
        ' Subclasses call this when the client control's value changes. iIsInternalChange True
        ' (programmatic) still resets the default box but raises no Changed, and the whole step
        ' sits inside a container command bracket.
        If Not pIsInitializing Then

            Me.BeginInitCommand()

            ResetDefault(iIsInternalChange)

            'Die Property soll ihren Wert sofort weiterbekannt geben
            If Not iIsInternalChange Then
                Me.OnChanged(QDaEventArgs.Empty)
            End If

            Me.EndInitCommand()
        End If
    End Sub
#End Region

#Region "pValue"
    ''' <summary>
    ''' Storage hook for the client value; the base getter returns Nothing and the setter discards,
    ''' so Value stays Nothing and ValueToString gives "" unless a subclass overrides it.
    ''' </summary>
    Protected Overridable Property pValue() As Object
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property
#End Region

#Region "DoNothing"
    Protected Overridable Function DoNothing() As Object
        Return Nothing
    End Function
#End Region

#Region "ValueToString"
    ''' <summary>
    ''' The string form that ValueChanged compares against the snapshot taken in the Value setter.
    ''' </summary>
    Protected Overridable Function ValueToString() As String
        If pValue Is Nothing Then
            ValueToString = ""
        Else
            ValueToString = pValue.ToString()
        End If
    End Function
#End Region

    Private mReadOnly As Boolean

    ''' <summary>
    ''' The setter pushes only this item's own flag; UpdateReadOnly(container) also folds in the
    ''' page's flag.
    ''' </summary>
    <DefaultValue(False)> _
    <Description("Sets or gets if changes are allowed to the value")> _
    Public Overridable Property [ReadOnly]() As Boolean
        Get
            Return mReadOnly
        End Get

        Set(ByVal iValue As Boolean)
            mReadOnly = iValue
            UpdateReadOnly(iValue)
        End Set
    End Property

    ''' <summary>
    ''' Folds in the parent's ReadOnly when the direct parent is a QDuPropPageBase, otherwise uses
    ''' this item's flag alone.
    ''' </summary>
    Private Sub UpdateReadOnly()
        If TypeOf Parent Is QDuPropPageBase Then
            UpdateReadOnly(CType(Parent, QDuPropPageBase))
        Else
            UpdateReadOnly(Me.ReadOnly)
        End If
    End Sub

    ''' <summary>
    ''' Read-only if either side is: item False and page True gives True.
    ''' </summary>
    Public Sub UpdateReadOnly(ByVal iContainer As QDuPropPageBase)
        Me.UpdateReadOnly(Me.ReadOnly OrElse iContainer.ReadOnly)
    End Sub

    ''' <summary>
    ''' The row itself always stays Enabled and only the client control is disabled.
    ''' oDefault.ReadOnly is assigned only when iReadOnly is True, and oDefault then updates itself
    ''' against this item.
    ''' </summary>
    Protected Overridable Sub UpdateReadOnly(ByVal iReadOnly As Boolean)
        Dim IsEnabled As Boolean = Not iReadOnly
        Enabled = True
        If iReadOnly Then oDefault.ReadOnly = iReadOnly
        oDefault.UpdateReadOnly(Me)
        If Not ClientControl() Is Nothing Then
            ClientControl.Enabled = IsEnabled
        End If
    End Sub


    ''' <summary>
    ''' String snapshot of the value at the last Value assignment; OnNew starts it at "".
    ''' </summary>
    Protected mOriginalValue As String

    ''' <summary>
    ''' Compares string forms, so an Integer 5 and the String "5" count as unchanged because both
    ''' give "5".
    ''' </summary>
    Public Overridable ReadOnly Property ValueChanged() As Boolean
        Get
            Return (mOriginalValue <> ValueToString)
        End Get
    End Property

#Region "TechnicalNamePresentation"
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return mTechnicalNamePresentation
        End Get
        Set(ByVal Value As QDeTechnicalNamePresentation)
            mTechnicalNamePresentation = Value
        End Set
    End Property
#End Region

#Region "GroupRendering"
    <DefaultValue(False)> _
    <Description("Applies group layout rendering for this property")> _
    Public Property GroupRendering() As Boolean
        Get
            Return mGroupRendering
        End Get
        Set(ByVal Value As Boolean)
            mGroupRendering = Value
            UpdateColoring()
        End Set
    End Property
#End Region

#Region "DockPadding"
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property DockPadding() As System.Windows.Forms.ScrollableControl.DockPaddingEdges
        Get
            Return MyBase.DockPadding
        End Get
    End Property
#End Region

#Region "BackColor"
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
            Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property
#End Region

#Region "Value"
    ''' <summary>
    ''' The setter stores through pValue and then snapshots it, so ValueChanged is False right after
    ''' any assignment, including those from FromPropertyMulti and the default box.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Value() As Object
        Get
            Return pValue
        End Get
        Set(ByVal Value As Object)
            pValue = Value
            mOriginalValue = ValueToString()
        End Set
    End Property
#End Region

#Region "WithDefault"
    ''' <summary>
    ''' The setter reselects the default control first, so DisplayDefault acts on the control now in
    ''' use.
    ''' </summary>
    Private mWithDefault As Boolean = True
    <DefaultValue(True)> _
    <Description("Property supports default handling (local or global)")> _
    Public Property WithDefault() As Boolean
        Get
            Return mWithDefault
        End Get
        Set(ByVal Value As Boolean)
            mWithDefault = Value
            UpdateDefaultControl()
            DisplayDefault()
        End Set
    End Property
#End Region

#Region "DefaultEnabled"
    Private mDefaultEnabled As Boolean = True

    <DefaultValue(True)> _
    <Description("Enables the Default-Checkbox")> _
    Public Overridable Property DefaultEnabled() As Boolean
        Get
            Return mDefaultEnabled
        End Get
        Set(ByVal Value As Boolean)
            mDefaultEnabled = Value
            DisplayDefault()
        End Set
    End Property
#End Region

#Region "IsDefault"
    ''' <summary>
    ''' When WithDefault is False the getter ends without Return and yields Unchecked, and the
    ''' setter does nothing. Setting Indeterminate enables ThreeState, and any other state disables
    ''' it.
    ''' </summary>
    <DefaultValue(False)> _
    <Description("Sets or gets if the returned value is the default")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property IsDefault() As CheckState
        Get
            If WithDefault Then
                Return mDefaultControl.CheckState
            End If
        End Get
        Set(ByVal Value As CheckState)
            If WithDefault Then
                mDefaultControl.ThreeState = (Value = CheckState.Indeterminate)
                mDefaultControl.CheckState = Value
            End If
        End Set
    End Property
#End Region

#Region "Text"
    ''' <summary>
    ''' Stored in oLabel; when the client renders the label itself, oLabel is hidden but still holds
    ''' the text.
    ''' </summary>
    <Description("Sets or gets the label text for this control")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Overrides Property Text() As String
        Get
            Return oLabel.Text
        End Get
        Set(ByVal Value As String)
            oLabel.Text = Value
            If ClientRendersLabel(Value) Then
                oLabel.Visible = False
            End If
        End Set
    End Property
#End Region

#Region "TextLabel"
    <Description("Sets or gets the label text for this control")> _
    Public Property TextLabel() As String
        Get
            Return oLabel.Text
        End Get
        Set(ByVal Value As String)
            oLabel.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops the designer from writing TextLabel, since Text already serializes the same label
    ''' text.
    ''' </summary>
    Public Function ShouldSerializeTextLabel() As Boolean
        Return False
    End Function
#End Region

#Region "TextDefault"
    ''' <summary>
    ''' Each change reapplies the fixed-width layout of oDefault.
    ''' </summary>
    <DefaultValue("Use precalculated setting")> _
    <Description("Sets or gets the text used to label the default button")> _
    Public Property TextDefault() As String
        Get
            Return oDefault.Text
        End Get
        Set(ByVal Value As String)
            oDefault.Text = Value
            CalculateDefaultWidth()
        End Set
    End Property
#End Region

#Region "ValueDefault"
    Private mDefaultValue As Object

    <DefaultValue("")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Description("Sets or gets the value which is preset as default")> _
    Public Overridable Property ValueDefault() As Object
        Get
            Return mDefaultValue
        End Get
        Set(ByVal Value As Object)
            mDefaultValue = Value
        End Set
    End Property
#End Region

#Region "GlobalDefault"
    ''' <summary>
    ''' A shared default control; when assigned, oDefault is hidden and the CheckState reads and
    ''' writes and DefaultChanged go through the shared control.
    ''' </summary>
    Private mGlobalDefault As IQDPropItemDefault

    <Description("Assigns a global default control")> _
    Public Property GlobalDefault() As IQDPropItemDefault
        Get
            Return mGlobalDefault
        End Get
        Set(ByVal Value As IQDPropItemDefault)
            ' Only a different instance triggers reselection and relayout.
            If Not Value Is mGlobalDefault Then
                mGlobalDefault = Value
                UpdateDefaultControl()
            End If
        End Set
    End Property
#End Region

#Region "WithMultipleValue"
    ''' <summary>
    ''' FromPropertyMulti resets this to False on every load.
    ''' </summary>
    Private mWithMultipleValue As Boolean
    <Description("Represents multiple (non equal) values")> _
    <DefaultValue(False)> _
    Public Overridable Property WithMultipleValue() As Boolean
        Get
            Return mWithMultipleValue
        End Get
        Set(ByVal Value As Boolean)
            mWithMultipleValue = Value
        End Set
    End Property
#End Region

#Region "ErrorProvider"
    Private mErrorProvider As ErrorProvider
    Public Property ErrorProvider() As ErrorProvider
        Get
            Return mErrorProvider
        End Get
        Set(ByVal Value As ErrorProvider)
            mErrorProvider = Value
        End Set
    End Property
#End Region

#Region "UpdateDefaultControl"
    ''' <summary>
    ''' Reassigning the WithEvents field mDefaultControl also moves the DefaultChanged subscription
    ''' to the new control. With WithDefault False it becomes Nothing, which is why IsDefault,
    ''' DisplayDefault, ResetDefault and CheckStateChangedHandler all check WithDefault first.
    ''' </summary>
    Private Sub UpdateDefaultControl()
        If WithDefault Then
            If mGlobalDefault Is Nothing Then
                mDefaultControl = oDefault
            Else
                mDefaultControl = mGlobalDefault
                oDefault.Visible = False
            End If
            ' Shows whichever default control was chosen, local or global.
            mDefaultControl.DefaultControl.Visible = True
        Else
            mDefaultControl = Nothing
            oDefault.Visible = False
        End If
        UpdateLayout()
    End Sub
#End Region

#Region "UpdateLayout"
    ''' <summary>
    ''' Stroke width for the custom frame; the left padding and the paint offset both derive from it
    ''' as gLineWidth - 1, which is 1 here.
    ''' </summary>
    Private gLineWidth As Integer = 2

    ''' <summary>
    ''' With a default control the client gets padding top 2, left 1 and bottom 1; without one,
    ''' bottom becomes 2. Colouring is reapplied afterwards because the layout can change with
    ''' WithDefault.
    ''' </summary>
    Private Sub UpdateLayout()
        Dim lPad_t As Integer 'Padding.Top
        Dim lPad_l As Integer
        Dim lPad_b As Integer
        Dim mClientControl As System.Windows.Forms.Control

        mClientControl = ClientControl()

        If WithDefault Then
            lPad_t = 2
            lPad_l = Math.Max(gLineWidth - 1, 0)
            lPad_b = 1
        Else
            lPad_t = 2
            lPad_l = Math.Max(gLineWidth - 1, 0)
            lPad_b = 2
        End If

        If Not mClientControl Is Nothing Then
            ' A panel client gets the window background, so it does not show the property colour
            ' of Box style.
            If TypeOf mClientControl Is Panel Then
                Dim lPanel As Panel
                lPanel = CType(mClientControl, Panel)
                lPanel.BackColor = System.Drawing.SystemColors.Window
            End If

            ' Padding is set on the client's layout extension from oLayoutVertical rather than on
            ' the control itself.
            With oLayoutVertical.GetLayoutExtension(mClientControl)
                .PaddingTop = lPad_t
                .PaddingLeft = lPad_l
                .PaddingBottom = lPad_b
            End With
        End If

        UpdateColoring()
    End Sub
#End Region

#Region "DisplayDefault"
    ''' <summary>
    ''' An item whose property cannot supply a default gets a read-only default box.
    ''' </summary>
    Private Sub DisplayDefault()
        If WithDefault Then
            mDefaultControl.DefaultReadOnly = Not DefaultEnabled
        End If
    End Sub
#End Region

#Region "ResetDefault"
    ''' <summary>
    ''' Skipped while the default box itself is changing Value, and when there is no default
    ''' control.
    ''' </summary>
    Private Sub ResetDefault(ByVal iIsInternalChange As Boolean)
        If Not mDefaultClicked AndAlso WithDefault Then
            mDefaultControl.Reset(iIsInternalChange)
        End If
    End Sub
#End Region

#Region "CheckStateChangedHandler"
    ''' <summary>
    ''' Checked loads ValueDefault; Indeterminate restores mStartValue (captured at EndInit) when it
    ''' is not Nothing; Unchecked keeps the current value. Changed is then raised once, with the
    ''' check box's own args.
    ''' </summary>
    Private Sub CheckStateChangedHandler(ByVal sender As System.Object, ByVal e As QDaCheckedStateEventArgs) Handles mDefaultControl.DefaultChanged
        If WithDefault Then

            Me.BeginInitCommand()

            ' Any ResetDefault or OnChanged reached while Value is assigned is suppressed by this
            ' flag.
            mDefaultClicked = True

            Select Case mDefaultControl.CheckState
                Case CheckState.Checked
                    Value = ValueDefault
                Case CheckState.Indeterminate
                    If Not mStartValue Is Nothing Then Value = mStartValue
            End Select

            mDefaultClicked = False

            OnChanged(e)

            Me.EndInitCommand()
        End If
    End Sub

#End Region

#Region "OnVisibleChanged"
    ''' <summary>
    ''' Each time the row becomes visible the default control is reselected, because a global
    ''' default may have been assigned while it was hidden.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible And Not Disposing Then
            UpdateDefaultControl()

            'Ausrichtung nochmal kontrollieren
            oLayoutVertical.DoLayout()
        End If
    End Sub
#End Region

#Region "OptionChangedHandler"
    ''' <summary>
    ''' Shared by both option events: relayout reapplies the colouring, and Invalidate repaints the
    ''' custom frame.
    ''' </summary>
    Private Sub OptionChangedHandler() Handles mOptions.PropertyColorChanged, mOptions.DrawStyleChanged
        UpdateLayout()
        Invalidate()
    End Sub
#End Region

#Region "FromPropertyMulti"

    ''' <summary>
    ''' Loads value, default and messages, then moves the MessageChanged and VisibleRequested
    ''' subscriptions to iProperty. mProperty is assigned last, so on the first load OnChanged does
    ''' nothing while Value is set.
    ''' </summary>
    Public Overridable Sub FromPropertyMulti(ByVal iProperty As QDpPropertyMulti)
        Dim lMessage As QDbMessage
        Dim lText As String = ""

        WithMultipleValue = False

        ' A property that cannot provide a default gets a read-only, unchecked default box and a
        ' Nothing ValueDefault.
        If iProperty.CanProvideDefault Then
            DefaultEnabled = True

            Value = iProperty.ValueResolved()
            ValueDefault = iProperty.ValueDefault()
            IsDefault = iProperty.IsDefault()
        Else
            DefaultEnabled = False

            Value = iProperty.ValueResolved()
            ValueDefault = Nothing
            IsDefault = CheckState.Unchecked
        End If

        If Not mErrorProvider Is Nothing Then
            ' Clears any earlier icon before the new text is set.
            mErrorProvider.SetError(ClientControl(), "")
            ' Messages are joined by newlines without a trailing one, so "A" and "B" give "A" +
            ' NewLine + "B"; with no messages the error text is "" and the icon goes away.
            For i As Integer = 0 To iProperty.Messages.Count - 1 Step 1
                lMessage = iProperty.Messages(i)
                lText &= lMessage.Text
                If i < iProperty.Messages.Count - 1 Then lText &= ControlChars.NewLine
            Next

            mErrorProvider.SetError(ClientControl(), lText)
            mErrorProvider.SetIconPadding(ClientControl(), 2)
            mErrorProvider.SetIconAlignment(ClientControl(), ErrorIconAlignment.TopRight)
        End If

        If Not mProperty Is Nothing Then
            ' Removing before adding keeps one subscription per event, even when the same property
            ' is loaded again.
            RemoveHandler mProperty.MessageChanged, AddressOf MessageChangedHandler
            RemoveHandler mProperty.VisibleRequested, AddressOf VisibleRequestedHandler
        End If

        AddHandler iProperty.MessageChanged, AddressOf MessageChangedHandler
        AddHandler iProperty.VisibleRequested, AddressOf VisibleRequestedHandler

        If Not mProperty Is iProperty Then
            mProperty = iProperty
        End If
    End Sub
#End Region

#Region "ToPropertyMulti"
    ''' <summary>
    ''' Requires a prior FromPropertyMulti, because mProperty is used directly; the current Value
    ''' and IsDefault are written into the bound property and the same instance is returned.
    ''' </summary>
    Public Overridable Function ToPropertyMulti() As QDpPropertyMulti
        mProperty.Reset(Value, IsDefault, False)
        Return mProperty
    End Function
#End Region

#Region "RedisplayNecessary"
    ''' <summary>
    ''' Reloads only when the sender is the property still bound, so events from a replaced property
    ''' are ignored.
    ''' </summary>
    Private Sub RedisplayNecessaryHandler(ByVal iSource As Object, ByVal iE As QDaEventArgs) Handles mProperty.RedisplayNecessary
        Dim lProperty As QDpPropertyMulti

        lProperty = CType(iSource, QDpPropertyMulti)

        If mProperty Is lProperty Then
            FromPropertyMulti(lProperty)
        End If

    End Sub
#End Region

#Region "MessageChangedHandler"

    ''' <exclude/>
    Private Sub MessageChangedHandler(ByVal iSender As Object, ByVal iEventArgs As EventArgs)
        ' Can run on any thread. It builds the same joined text as FromPropertyMulti and updates
        ' the UI only when there is new text or an existing error to clear; for example, empty
        ' text with no current error does nothing.
        Dim lText As String = ""
        Dim lProperty As QDpPropertyMulti
        Dim lMessage As QDbMessage = Nothing
        Dim i As Integer = 0
        Dim lMessageChangedMethod As MessageChangedDelegate = Nothing
        Dim lForm As Form

        lProperty = CType(iSender, QDpPropertyMulti)

        While i < lProperty.Messages.Count
            lMessage = lProperty.Messages(i)
            lText += lMessage.Text()
            If i < lProperty.Messages.Count - 1 Then
                lText += ControlChars.NewLine
            End If
            i += 1
        End While

        If Not mErrorProvider Is Nothing AndAlso (lText <> "" OrElse mErrorProvider.GetError(ClientControl()) <> "") Then
            lMessageChangedMethod = New MessageChangedDelegate(AddressOf MessageChangedMethod)
            ' Off the UI thread the update is posted asynchronously and dropped when there is no
            ' form or the form is hidden.
            If InvokeRequired Then
                lForm = FindForm()
                If Not lForm Is Nothing AndAlso lForm.Visible Then
                    BeginInvoke(lMessageChangedMethod, New Object() {lText})
                End If
            Else
                MessageChangedMethod(lText)
            End If
        End If
    End Sub
#End Region

#Region "VisibleRequestedHandler"
    ''' <exclude/>
    Private Sub VisibleRequestedHandler(ByVal iSender As Object, ByVal iEventArgs As EventArgs)
        Dim lVisibleRequestedMethod As VisibleRequestedDelegate
        Dim lForm As Form

        ' Same marshalling rule as MessageChangedHandler: posted when off-thread with a visible
        ' form, run directly on the UI thread.
        lVisibleRequestedMethod = New VisibleRequestedDelegate(AddressOf VisibleRequestedMethod)

        If InvokeRequired Then
            lForm = FindForm()
            If Not lForm Is Nothing AndAlso lForm.Visible Then
                BeginInvoke(lVisibleRequestedMethod)
            End If
        Else
            VisibleRequestedMethod()
        End If
    End Sub
#End Region

#Region "MessageChangedMethod"
    Private Sub MessageChangedMethod(ByVal iErrorText As String)

        ' A window handle is needed before an error icon can be positioned on this control. It is
        ' made only under a parent that has one, as in VisibleApplyMethod.
        If Not IsHandleCreated AndAlso (Parent Is Nothing OrElse Parent.IsHandleCreated) Then
            CreateHandle()
        End If

        ' After setting the icon, the layout and an immediate repaint make the row show the new
        ' error at once.
        mErrorProvider.SetError(ClientControl, iErrorText)
        mErrorProvider.SetIconPadding(ClientControl(), 2)

        oLayoutVertical.DoLayout()
        Refresh()

    End Sub
#End Region

#Region "VisibleRequestedMethod"
    ''' <summary>
    ''' Marks only the nearest enclosing QDiTabPage as visibility-requested and stops there; with no
    ''' such ancestor nothing is marked. Unlike the other methods, it creates the handle whatever
    ''' the parent's state.
    ''' </summary>
    Private Sub VisibleRequestedMethod()
        Dim lControl As Control

        If Not IsHandleCreated Then
            CreateHandle()
        End If

        lControl = Parent
        While lControl IsNot Nothing
            If TypeOf lControl Is QDiTabPage Then
                CType(lControl, QDiTabPage).IsVisibleRequested = True
                Exit While
            Else
                lControl = lControl.Parent
            End If
        End While
    End Sub
#End Region

#Region "InitMembers"

    ''' <summary>
    ''' True between BeginInit and EndInit; it blocks OnChanged and DataControlChanged.
    ''' </summary>
    Protected pIsInitializing As Boolean
    ''' <summary>
    ''' When True, OnChanged leaves the bound property's messages in place.
    ''' </summary>
    Protected pIsError As Boolean = False
    ''' <summary>
    ''' The value at EndInit, which the default box's Indeterminate state restores.
    ''' </summary>
    Private mStartValue As Object
    Private mLastValue As Object

#End Region

#Region "BeginInit"
    ''' <summary>
    ''' The start value is cleared here, so until EndInit an Indeterminate click restores nothing.
    ''' </summary>
    Public Overridable Sub BeginInit() Implements ISupportInitialize.BeginInit
        pIsInitializing = True
        mStartValue = Nothing
    End Sub
#End Region

#Region "EndInit"
    ''' <summary>
    ''' The value at the end of initialization becomes the restore point for Indeterminate.
    ''' </summary>
    Public Overridable Sub EndInit() Implements ISupportInitialize.EndInit
        pIsInitializing = False
        mStartValue = Value
        mLastValue = Value
        UpdateLayout()
    End Sub
#End Region

#Region "OnPaint"
    ''' <summary>
    ''' None and Box rely on back colours alone; only Custom with mOwnerDrawInternal draws the frame
    ''' and tabs.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Select Case mDefaultStyles
            Case QDeDefaultStyles.None, QDeDefaultStyles.Box
            Case QDeDefaultStyles.Custom
                If mOwnerDrawInternal Then PaintCustom(e)
        End Select
    End Sub
#End Region

#Region "PaintCustom"
    ''' <summary>
    ''' Draws a frame in the property colour plus a filled tab behind the label and, when oDefault
    ''' is visible, a second tab behind it. With gLineWidth 2 the offset is 1 and the vertical line
    ''' sits at x = 1.
    ''' </summary>
    Private Sub PaintCustom(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim lColor As System.Drawing.Color = mOptions.PropertyColor
        Dim lBrush As System.Drawing.Brush = New System.Drawing.SolidBrush(lColor)

        Dim lPoints As Point()
        Dim lPen As Pen
        Dim lGraphicPath As System.Drawing.Drawing2D.GraphicsPath
        Dim lMarginL As Integer
        Dim lMarginT As Integer
        Dim lMarginR As Integer
        Dim lMarginB As Integer
        Dim lOffset As Integer
        Dim lIshOffset As Integer

        lOffset = gLineWidth - 1

        lMarginL = Math.Max(lOffset, 0)
        lMarginR = Me.Width

        ' Without a visible default box the bottom line falls at the control's full height.
        If oDefault.Visible Then
            lMarginT = oDefault.Top
            ' For example, oDefault.Top 20 and Height 17 give lMarginB 36 and lMarginT 21.
            lMarginB = lMarginT + oDefault.Height - 1

            lMarginT += lOffset
            lIshOffset = oDefault.Width + 2
        Else
            lMarginT = Me.Height
        End If

        Dim lSize As Size
        ' The text is measured with the label width as the wrap limit, so long labels make the tab
        ' taller rather than wider.
        lSize = e.Graphics.MeasureString(oLabel.Text, oLabel.Font, oLabel.Width).ToSize()
        Const lSpace As Integer = 5
        ' A label 60 px wide gives a tab body 65 px wide, and its tip reaches 69 px.
        Dim lWidth As Integer = lSize.Width + lSpace
        Dim lHeight As Integer = lSize.Height

        lPen = New System.Drawing.Pen(lColor)
        lPen.Width = gLineWidth
        ' Top line at the label height, left line down to lMarginT, bottom line at lMarginT.
        e.Graphics.DrawLine(lPen, 0, lHeight, lMarginR, lHeight)
        e.Graphics.DrawLine(lPen, lMarginL, lHeight, lMarginL, lMarginT)
        e.Graphics.DrawLine(lPen, 0, lMarginT, lMarginR, lMarginT)
        lPen.Dispose()

        ' Lifts the tab by the offset so its lower edge overlaps the top line.
        lHeight -= lOffset

        Dim lPoint1 As New Point(0, lHeight + 2)
        Dim lPoint2 As New Point(0, 2)
        Dim lPoint3 As New Point(2, 0)
        Dim lPoint4 As New Point(lWidth, 0)
        Dim lPoint5 As New Point(lWidth + 2, 2)
        Dim lPoint6 As New Point(lWidth + 2, lHeight - 2)
        Dim lPoint7 As New Point(lWidth + 4, lHeight)
        Dim lPoint8 As New Point(2, lHeight)
        Dim lPoint9 As New Point(0, lHeight + 2)

        lPoints = New System.Drawing.Point() {lPoint1, lPoint2, lPoint3, lPoint4, lPoint5, lPoint6, lPoint7, lPoint8, lPoint9}

        lGraphicPath = New Drawing2D.GraphicsPath
        lGraphicPath.AddLines(lPoints)

        e.Graphics.FillPath(lBrush, lGraphicPath)

        lGraphicPath.Dispose()

        ' The second tab starts one more pixel down (Top + 2, so 22 in the example) and is
        ' oDefault.Width + 2 wide, matching the tab shape above.
        If oDefault.Visible Then
            lMarginT += lOffset

            Dim lPoint1_ As New Point(0, lMarginT - 2)
            Dim lPoint2_ As New Point(0, lMarginB - 2)
            Dim lPoint3_ As New Point(2, lMarginB)
            Dim lPoint4_ As New Point(lIshOffset, lMarginB)
            Dim lPoint5_ As New Point(lIshOffset + 2, lMarginB - 2)
            Dim lPoint6_ As New Point(lIshOffset + 2, lMarginT + 2)
            Dim lPoint7_ As New Point(lIshOffset + 4, lMarginT)
            Dim lPoint8_ As New Point(2, lMarginT)
            Dim lPoint9_ As New Point(0, lMarginT - 2)

            lPoints = New System.Drawing.Point() {lPoint1_, lPoint2_, lPoint3_, lPoint4_, lPoint5_, lPoint6_, lPoint7_, lPoint8_, lPoint9_}

            lGraphicPath = New Drawing2D.GraphicsPath
            lGraphicPath.AddLines(lPoints)

            e.Graphics.FillPath(lBrush, lGraphicPath)

            lGraphicPath.Dispose()

        End If

        lBrush.Dispose()

    End Sub
#End Region

#Region "UpdateColoring"
    ''' <summary>
    ''' Rereads the draw style first, so OnPaint sees the current option; without GroupRendering the
    ''' plain look is always used.
    ''' </summary>
    Private Sub UpdateColoring()
        mDefaultStyles = mOptions.DrawStyle
        If GroupRendering Then
            Select Case mDefaultStyles
                Case QDeDefaultStyles.None
                    ColoringNone()

                Case QDeDefaultStyles.Box
                    ColoringBox()

                Case QDeDefaultStyles.Custom
                    mOwnerDrawInternal = True
                    ColoringCustom()
            End Select
        Else
            ColoringNone()
        End If
    End Sub
#End Region

#Region "ColoringNone"
    ''' <summary>
    ''' Plain look: regular label font, window background, transparent label and default box, no
    ''' side padding, no owner drawing.
    ''' </summary>
    Private Sub ColoringNone()
        mOwnerDrawInternal = False
        oLabel.Font = New Font(Font, FontStyle.Regular)
        BackColor = SystemColors.Window
        oLabel.BackColor = Color.Transparent
        oDefault.BackColor = Color.Transparent
        DockPadding.Left = 0
        DockPadding.Right = 0
    End Sub
#End Region

#Region "ColoringBox"
    ''' <summary>
    ''' Box look: bold label and the whole row filled with the property colour, with 1 px side
    ''' padding.
    ''' </summary>
    Private Sub ColoringBox()
        oLabel.Font = New Font(Font, FontStyle.Bold)
        BackColor = mOptions.PropertyColor
        oLabel.BackColor = Color.Transparent
        oDefault.BackColor = Color.Transparent
        ' The second assignment wins, so the default box ends up in the property colour.
        oDefault.BackColor = mOptions.PropertyColor
        DockPadding.Left = 1
        DockPadding.Right = 1
    End Sub
#End Region

#Region "ColoringCustom"
    ''' <summary>
    ''' Custom look: window background with bold label; only the default box takes the property
    ''' colour, and PaintCustom draws the rest.
    ''' </summary>
    Private Sub ColoringCustom()
        oLabel.Font = New Font(Font, FontStyle.Bold)
        BackColor = SystemColors.Window
        oLabel.BackColor = Color.Transparent
        oDefault.BackColor = mOptions.PropertyColor
        DockPadding.Left = 1
        DockPadding.Right = 0
    End Sub
#End Region

#Region "CalculateDefaultWidth"
    ''' <summary>
    ''' The default box keeps a fixed width with 8 px of right padding in the vertical layout.
    ''' </summary>
    Public Sub CalculateDefaultWidth()
        With oLayoutVertical.GetLayoutExtension(oDefault)
            .ConstantWidth = True
            .PaddingRight = 8
        End With
    End Sub
#End Region

#Region "FindPropPageContainer"
    ''' <summary>
    ''' Walks up the parents to the first IQDPropPageContainer, returning Nothing when there is
    ''' none.
    ''' </summary>
    Private Function FindPropPageContainer() As IQDPropPageContainer
        Dim lControl As Control
        Dim PropPageContainer As IQDPropPageContainer = Nothing

        lControl = Me.Parent
        While lControl IsNot Nothing
            If TypeOf lControl Is IQDPropPageContainer Then
                PropPageContainer = CType(lControl, IQDPropPageContainer)
                Exit While
            Else
                lControl = lControl.Parent
            End If
        End While

        Return PropPageContainer
    End Function
#End Region

#Region "BeginInitCommand"
    Private mPropPageContainer As IQDPropPageContainer
    ''' <summary>
    ''' The container is looked up once and cached. The item must then sit under an
    ''' IQDPropPageContainer, or the call on Nothing throws a NullReferenceException.
    ''' </summary>
    Protected Sub BeginInitCommand()

        If mPropPageContainer Is Nothing Then
            mPropPageContainer = FindPropPageContainer()
        End If

        mPropPageContainer.BeginInitCommand()

    End Sub
#End Region

#Region "EndInitCommand"
    ''' <summary>
    ''' Must follow BeginInitCommand, which sets the cached container this call uses.
    ''' </summary>
    Protected Sub EndInitCommand()
        mPropPageContainer.EndInitCommand()
    End Sub
#End Region

#Region "GetEmptyValue"
    ''' <summary>
    ''' Public field that shadows the inherited member of the same name; it chooses which constant
    ''' GetEmptyValue returns.
    ''' </summary>
    <DefaultValue(QDeEmptyValue.NoDefaultDeterminable)> Public Shadows EmptyValue As QDeEmptyValue = QDeEmptyValue.NoDefaultDeterminable

    Public Function GetEmptyValue() As QDbValue
        Select Case EmptyValue
            Case QDeEmptyValue.Empty
                Return QDgConstants.Values.Emtpy
            Case QDeEmptyValue.NoDefaultDeterminable
                Return QDgConstants.Values.DefaultNotDeterminable
            Case QDeEmptyValue.AsInQuery
                Return QDgConstants.Values.AsInQuery
            Case QDeEmptyValue.AsInHierarchy
                Return QDgConstants.Values.AsInHierarchy
            Case QDeEmptyValue.ExpandAll
                Return QDgConstants.Values.ExpandAll
            Case QDeEmptyValue.FromInfoObject
                Return QDgConstants.Values.FromInfoObject
            Case QDeEmptyValue.FromVariable
                Return QDgConstants.Values.FromVariable
            Case Else
                Return QDgConstants.Values.Emtpy
        End Select
    End Function
#End Region

#Region "Visible"
    ''' <summary>
    ''' Logical visibility, kept apart from the control's real state; OnNew seeds it from
    ''' MyBase.Visible, the setter only stores it, and VisibleApply applies it.
    ''' </summary>
    Private mVisible As Boolean

    Public Shadows Property Visible() As Boolean
        Get
            Return mVisible
        End Get
        Set(ByVal Value As Boolean)
            mVisible = Value
        End Set
    End Property
#End Region

#Region "VisibleApply"
    ''' <summary>
    ''' Applies mVisible on the UI thread; off-thread calls are posted only while the form exists
    ''' and is visible, and are dropped otherwise.
    ''' </summary>
    Public Sub VisibleApply()
        Dim lForm As Form
        Dim lVisibleApplyMethod As VisibleApplyDelegate

        If InvokeRequired Then
            lVisibleApplyMethod = New VisibleApplyDelegate(AddressOf VisibleApplyMethod)
            lForm = FindForm()
            If Not lForm Is Nothing AndAlso lForm.Visible Then
                BeginInvoke(lVisibleApplyMethod)
            End If
        Else
            VisibleApplyMethod()
        End If
    End Sub
#End Region

#Region "VisibleApplyMethod"
    Private Sub VisibleApplyMethod()
        ' The window is made here only under a parent that has one: Mono parks it otherwise, and a
        ' parked window that is hidden when its parent is shown (Formula group) never moves back.
        If Not IsHandleCreated AndAlso (Parent Is Nothing OrElse Parent.IsHandleCreated) Then
            CreateHandle()
        End If

        ' Only here does the logical flag reach the real control visibility.
        MyBase.Visible = mVisible
    End Sub
#End Region

#Region "SetIncompatibleServer"
    ''' <summary>
    ''' Requires ErrorProvider to be assigned; it marks the client control with a fixed message at
    ''' the top right.
    ''' </summary>
    Public Sub SetIncompatibleServer()
        mErrorProvider.SetError(ClientControl, "Not supported by server")
        mErrorProvider.SetIconPadding(ClientControl(), 2)
        mErrorProvider.SetIconAlignment(ClientControl(), ErrorIconAlignment.TopRight)
    End Sub
#End Region

#Region "ResumeLayout"
    ''' <summary>
    ''' Before layout resumes, oLabel is moved to the front of the z-order and oDefault to the back,
    ''' so docking processes them in a fixed order.
    ''' </summary>
    Overloads Sub ResumeLayout(ByVal iPerformLayout As Boolean)
        Controls.SetChildIndex(oDefault, Controls.Count)
        Controls.SetChildIndex(oLabel, 0)

        MyBase.ResumeLayout(iPerformLayout)
    End Sub
#End Region

End Class

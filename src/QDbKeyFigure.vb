' Models a key-figure InfoObject and key-figure hierarchy nodes. Create returns the registered
' QDbKeyFigure for a name, registering a new one in QDgGlobal.InfoObjects when none exists.
' FromTable then fills decimals, scaling, aggregation and key-figure type from a backend row. The
' menu and command hooks add key-figure options before handing over to the base class.
' QDbKeyfigureHierarchy is a named tree node whose Name changes are reported through KeyChanged,
' so an owning collection can follow its key.
Option Strict On
Option Explicit On

Imports com.sap.bi.et.Communication.RZX0

Friend Class QDbKeyFigure
    Inherits QDbInfoObject
    Implements IQDPropertiesKeyfigure
    Implements IQDValueType
    Implements IQDKeyfigure
    Implements IQDCallLate

#Region "Create"
    ''' <summary>
    ''' Only Create in this class calls this, so new instances enter the registry there.
    ''' </summary>
    Private Sub New(ByVal iName As String)
        MyBase.New()
        _Name = iName
        pIconId = QDgConstants.IconId.KeyfigureActive
    End Sub

    Public Shared Function Create(ByVal iInfoObjectName As String) As QDbKeyFigure
        ' A blank or whitespace-only name is rejected before any registry lookup.
        If iInfoObjectName.Trim = "" Then
            Throw New QDxInfoObjectException("No InfoObjectName (KeyFigure)")
        End If

        Dim loModel As QDbInfoObject
        loModel = QDgGlobal.InfoObjects.Item(iInfoObjectName)
        ' If the name is absent, a key figure is created and registered. If another InfoObject
        ' type holds it, an exception names the object. An existing key figure is reused, so
        ' repeated calls with one name return the same instance.
        If loModel Is Nothing Then
            loModel = New QDbKeyFigure(iInfoObjectName)
            QDgGlobal.InfoObjects.Add(loModel, False)
        ElseIf Not TypeOf loModel Is QDbKeyFigure Then
            Throw New QDxInfoObjectException( _
                String.Format("InfoObject {0} is of type {1}, requested type is ""Key figure"" InfoObject!", _
                iInfoObjectName, loModel.InfoObjectType.ToString)) With { _
                    .InfoObjectName = iInfoObjectName}
        End If
        Return CType(loModel, QDbKeyFigure)
    End Function

#End Region

#Region "Properties <InfoObjectFile>"
    Public Overrides ReadOnly Property LowHighFlag() As QDeLowHighFlag
        Get
            Return QDeLowHighFlag.Value
        End Get
    End Property

    Public Overrides ReadOnly Property InfoObjectType() As QDeInfoObjectType
        Get
            ' An unset type (Nil) reports KeyFigure.
            If pInfoObjectType = QDeInfoObjectType.Nil Then
                Return QDeInfoObjectType.KeyFigure
            End If

            Return pInfoObjectType
        End Get
    End Property

    Friend Overrides Sub FromTable(ByVal isInfoObject As RSZ_X_COBPRO, _
                                     ByVal itCompound As RSZ_X_IOBJ_CMPTable)
        ' The base reads the shared InfoObject fields before the key-figure columns are applied.
        MyBase.FromTable(isInfoObject, itCompound)

        ' KYFDECIM wins over DECIMALS when non-empty, and "2" is used if both are empty. Example:
        ' KYFDECIM "" and DECIMALS "0" gives "0", because only an empty string triggers the
        ' fallback.
        If isInfoObject.KYFDECIM = "" Then
            DecimalPlaces.AbapValue = isInfoObject.DECIMALS
        Else
            DecimalPlaces.AbapValue = isInfoObject.KYFDECIM
        End If
        If DecimalPlaces.AbapValue = "" Then
            DecimalPlaces.AbapValue = "2"
        End If

        ' An empty KYFPRSNT becomes "0", so ScalingFactor holds a non-empty AbapValue after
        ' loading.
        ScalingFactor.AbapValue = isInfoObject.KYFPRSNT
        If ScalingFactor.AbapValue = "" Then
            ScalingFactor.AbapValue = "0"
        End If

        ' General and exception aggregation are converted from AGGRGEN and AGGREXC, and AGGRCHA is
        ' stored as the aggregation's InfoObjectName.
        Aggregation.General = QDgEnum.ToAggregationType(isInfoObject.AGGRGEN)
        Aggregation.Exception = QDgEnum.ToAggregationType(isInfoObject.AGGREXC)
        Aggregation.InfoObjectName = isInfoObject.AGGRCHA

        mKeyFigureType = QDgEnum.ToKeyFigureType(isInfoObject.KYFTP)
    End Sub

    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the object-name text is specific to this class, taken from the text pool entry
            ' "165". Every other description type is answered by the base.
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("165", "Keyfigure")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, _
                                       ByRef cPopupMenu As QDePopupMenu)
        ' Clipboard is always added, and InsertToken only for formula operands. The flags are
        ' OR-ed, so the caller's options survive and the base call sees them.
        cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
        Select Case iCommandContext.AreaType
            Case QDeAreaType.FormulaOperands
                cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken
        End Select
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                    ByVal iCommandContext As QDbCommandContext, _
                                    ByRef cResult As QDeCommandAllowed)
        ' In the formula editor, Cut, Copy, Paste, Delete and ViewProperties are allowed and any
        ' other command is deferred to the area (AskArea). In other areas nothing is set here. The
        ' base is called in both cases, after these settings.
        If iCommandContext.AreaType = QDeAreaType.FormulaEdit Then
            Select Case iCommand.Name
                Case "Cut"
                    QDgGlobal.ToCommandAllowed(True, cResult)
                Case "Copy"
                    QDgGlobal.ToCommandAllowed(True, cResult)
                Case "Paste"
                    QDgGlobal.ToCommandAllowed(True, cResult)
                Case "Delete"
                    QDgGlobal.ToCommandAllowed(True, cResult)
                Case "ViewProperties"
                    QDgGlobal.ToCommandAllowed(True, cResult)
                Case Else
                    QDgGlobal.ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)
            End Select
        End If

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        ' A header line is followed by detail lines one level deeper. IsDetail and the indent are
        ' restored at the end so later output is unaffected.
        cProtocol.IsHierarchy = True
        cProtocol.WriteLine("KYF: " & Name.Value & "  [" & Text.ValueResolved & "]")
        cProtocol.Indent()
        cProtocol.IsDetail = True
        cProtocol.WriteLine("Decimals = " & DecimalPlaces.Value.ToString)
        cProtocol.WriteLine("ScalingFactor = " & ScalingFactor.Value.ToString)
        Aggregation.DebugProtocol(cProtocol)
        cProtocol.WriteLine("KeyFigureType = " & KeyFigureType.ToString)
        cProtocol.IsDetail = False
        cProtocol.Unindent()
    End Sub

#End Region

    ''' <summary>
    ''' These are built with this key figure as owner during construction, so they exist before
    ''' FromTable writes AbapValue into them.
    ''' </summary>
    Private mDecimalPlaces As New QDpDecimalPlaces(Me)
    Private mScalingFactor As New QDpScalingFactor(Me)
    ''' <summary>
    ''' FromTable fills this, and AggregationGeneral and CallLateAllowed read its General value.
    ''' </summary>
    Friend Aggregation As QDsAggregation
    Private mKeyFigureType As QDeKeyFigureType
    Public ReadOnly Property ScalingFactor() As QDpScalingFactor
        Get
            Return mScalingFactor
        End Get
    End Property

    Public ReadOnly Property DecimalPlaces() As QDpDecimalPlaces
        Get
            Return mDecimalPlaces
        End Get
    End Property

#Region "IQDKeyfigure"
    ''' <summary>
    ''' This and DisplayCharacteristic both return the shared key-figure meta characteristic,
    ''' whatever view is passed.
    ''' </summary>
    Public ReadOnly Property Characteristic() As QDbCharacteristic Implements IQDKeyfigure.Characteristic
        Get
            Return QDmMetaBase.MetaKeyfigure
        End Get
    End Property

    Public Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic Implements IQDKeyfigure.DisplayCharacteristic
        Return QDmMetaBase.MetaKeyfigure
    End Function

    Public ReadOnly Property KeyFigureType() As QDeKeyFigureType Implements IQDKeyfigure.KeyFigureType
        Get
            Return mKeyFigureType
        End Get
    End Property

    Public ReadOnly Property Folder() As String Implements IQDKeyfigure.Folder
        Get
            Return ""
        End Get
    End Property
#End Region

#Region "IQDCallLate"
    Public ReadOnly Property AggregationGeneral() As QDeAggregationType Implements IQDKeyfigure.AggregationGeneral
        Get
            Return Aggregation.General
        End Get
    End Property

    ''' <summary>
    ''' NotDefined is read as Summation before comparing with the general aggregation. Example:
    ''' General = Summation and iAggregation = NotDefined gives True. Any other requested type must
    ''' equal General exactly.
    ''' </summary>
    Private Function CallLateAllowed(ByVal iAggregation As QDeAggregationType) As Boolean Implements IQDCallLate.CallLateAllowed
        If iAggregation = QDeAggregationType.NotDefined Then
            iAggregation = QDeAggregationType.Summation
        End If
        Return iAggregation = Aggregation.General
    End Function
#End Region

End Class

'************************************************************************************
Friend Class QDbKeyfigureHierarchy
    Implements IQDCollectionEntry

#Region " IDisposable Support "

    ''' <summary>
    ''' The first Dispose call sets this, so IsDisposing is raised at most once.
    ''' </summary>
    Private disposed As Boolean = False

    Public Sub New(ByVal iName As String, ByVal iText As String)
        MyBase.New()

        mName = iName
        mText = iText
        ' The node starts with an empty child collection, and Parent stays unset until assigned.
        mNodes = New QDcKeyfigureHierarchy(QDgGlobal.DisplayClassAndMethod)
    End Sub

    Public Event IsDisposing As IQDDisposable.IsDisposingEventHandler Implements IQDDisposable.IsDisposing

    Protected Sub OnIsDisposing()
        RaiseEvent IsDisposing(Me, QDaDisposeEventArgs.Empty)
    End Sub

    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                OnIsDisposing()
            End If
        End If
        Me.disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IQDDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "IQDCollectionEntry"
    Private mName As String
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal Value As String)
            ' KeyChanged fires only on a real change and carries the old and new name, so a
            ' collection keyed by Key can re-index the entry.
            If mName <> Value Then
                Dim lsOldKey As String = mName
                mName = Value
                OnKeyChanged(New QDaKeyChangedEventArgs(lsOldKey, mName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The collection key is the Name, so setting it goes through the Name setter and raises
    ''' KeyChanged.
    ''' </summary>
    Private Property Key() As String Implements IQDCollectionEntry.Key
        Get
            Return Name
        End Get
        Set(ByVal Value As String)
            Name = Value
        End Set
    End Property

    Public Event KeyChanged(ByVal sender As IQDCollectionEntry, ByVal e As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged
    Protected Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
        RaiseEvent KeyChanged(Me, iEventArgs)
    End Sub

#End Region

    Private mText As String
    Public Property Text() As String
        Get
            Return mText
        End Get
        Set(ByVal Value As String)
            mText = Value
        End Set
    End Property

    Private mParent As QDbKeyfigureHierarchy
    Public Property Parent() As QDbKeyfigureHierarchy
        Get
            Return mParent
        End Get
        Set(ByVal Value As QDbKeyfigureHierarchy)
            mParent = Value
        End Set
    End Property

    Private mNodeType As QDeInfoObjectType
    Public Property NodeType() As QDeInfoObjectType
        Get
            Return mNodeType
        End Get
        Set(ByVal Value As QDeInfoObjectType)
            mNodeType = Value
        End Set
    End Property

    Private mNodes As QDcKeyfigureHierarchy
    Public ReadOnly Property Nodes() As QDcKeyfigureHierarchy
        Get
            Return mNodes
        End Get
    End Property

    ''' <summary>
    ''' The key figure this node stands for is not set by the constructor.
    ''' </summary>
    Private mKeyfigure As IQDKeyfigure
    Public Property Keyfigure() As IQDKeyfigure
        Get
            Return mKeyfigure
        End Get
        Set(ByVal Value As IQDKeyfigure)
            mKeyfigure = Value
        End Set
    End Property
End Class

Option Strict On
Option Explicit On

Imports com.sap.bi.et.Communication

Partial Friend Class QDbRestrictedKeyfigure
    Inherits QDbSelection
    Implements IQDValueType
    Implements IQDKeyfigure
    Implements IQDCallLate

     ''' <summary>
     ''' Empty is the default template that EmptyInstance and PropertyParent return.
     ''' FormulaCollision defaults to "3" and Hidden to "" (not hidden).
     ''' </summary>
     Shared Sub New()
        Empty = New QDbRestrictedKeyfigure
        Empty.Name.Value = ""
        Empty.Text.Value = QDgGlobal.TextPool("246", "New restricted keyfigure")
        Empty.SignInversion.Value = False
        Empty.ScalingFactor.Value = ""
        Empty.DecimalPlaces.Value = ""
        Empty.TargetCurrency.Value = QDbValue.Empty
        Empty.ConversionTypeCurrency.Value = QDbValue.Empty
        Empty.FormulaCollision.Value = "3"
        Empty.Hidden.Value = ""
        Empty.Highlight.Value = False
    End Sub

    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    ReadOnly Property Folder() As String Implements IQDKeyfigure.Folder
        Get
            Return mFolder
        End Get
    End Property

    Public Shared Function Load( _
        ByVal iInfoProvider As QDbInfoProvider _
    ) As QDcElement

        Dim lElement As QDbElement
        Dim lRestKfs As QDcElement
        Dim lResult As New QDcElement("QDbRestrictedKeyfigure::Load")

        lRestKfs = QDbElement.Load(iInfoProvider, QDeElementType.RestrictedKeyfigure)
        ' The generic loader may return other element types, so only restricted key figures
        ' are kept.
        For Each lElement In lRestKfs
            If TypeOf lElement Is QDbRestrictedKeyfigure Then
                lResult.Add(lElement, False)
            End If
        Next
        Return lResult
    End Function


    Private Sub Init()
        pElementSubType = QDeElementType.RestrictedKeyfigure
        pIconId = QDgConstants.IconId.RestrictedKeyfigure
        pRequiredTables = CType(897, com.sap.bi.et.Communication.IRZX0.QueryTableName)
        Reusable = True

        Created = QDsChangeData.Create
        ' A new element starts with identical created and last-changed data.
        LastChanged = Created

        pParseTextForVariables = True
    End Sub

    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

    Friend Shared Function Create( _
        ByVal iUid As String _
        ) As QDbRestrictedKeyfigure
        Dim lElement As QDbElement

        ' Reuses an already registered element with the same uid rather than creating a second
        ' one.
        lElement = QDgGlobal.Elements.Item(iUid)
        If lElement Is Nothing Then
            lElement = New QDbRestrictedKeyfigure(iUid)
        Else
            ' A uid that already belongs to another element type raises an error instead of
            ' being cast.
            If Not TypeOf lElement Is QDbRestrictedKeyfigure Then
                Throw New QDxElementException( _
                    String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                        lElement.Text.Value, lElement.Uid, lElement.GetType.Name, "QDbRestrictedKeyfigure") _
                    ) With {.Uid = lElement.Uid}
            End If
        End If
        Return CType(lElement, QDbRestrictedKeyfigure)
    End Function

    Protected Overrides Sub FromTable( _
        ByVal isCompIc As com.sap.bi.et.Communication.RZX0.RSZ_X_COMPIC, _
        ByVal iElements As QDcElement _
        )
        ' The base loads the common fields first. The folder is taken from the same row
        ' afterwards.
        MyBase.FromTable( _
            isCompIc, _
            iElements _
            )
        mFolder = isCompIc.FOLDER
    End Sub

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' "X" and "Y" are the two hidden levels. Any other value, including "", shows the
            ' normal icon.
            Select Case Hidden.ValueResolved
                Case "X"
                    Return QDgConstants.IconId.RestrictedKeyfigureVeryHidden
                Case "Y"
                    Return QDgConstants.IconId.RestrictedKeyfigureHidden
                Case Else
                    Return QDgConstants.IconId.RestrictedKeyfigure
            End Select
        End Get
    End Property

    Default Public Overrides ReadOnly Property Description( _
        ByVal iDescriptionType As QDeDescriptionType _
        ) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("163", "Restricted keyfigure")
                Case QDeDescriptionType.SaveCommandText
                    Return QDgGlobal.TextPool("ZVV", "Save restricted keyfigure")
                Case QDeDescriptionType.SaveAsCommandText
                    Return QDgGlobal.TextPool("ZVE", "Save restricted keyfigure as...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides Function ToDisplayHeader( _
        ByVal cView As IQDView, _
        ByVal iDisplayContext As QDbDisplayContext _
        ) As QDeToDisplayResult
        Return MyBase.ToDisplayHeader(cView, iDisplayContext)
    End Function

    Public Overrides Function ToDisplayDetail( _
        ByVal cView As IQDView, _
        ByVal iDisplayContext As QDbDisplayContext _
        ) As QDeToDisplayResult
        Dim lResult As QDeToDisplayResult

        ' Outside the selection detail area the element is always displayed, without
        ' consulting the base.
        lResult = QDeToDisplayResult.Display
        Select Case iDisplayContext.AreaType
            Case QDeAreaType.SelectionDetail
                lResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
        End Select
        Return lResult
    End Function

    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub CommandAllowed( _
        ByVal iCommand As QDbCommandBase, _
        ByVal iCommandContext As QDbCommandContext, _
        ByRef cResult As QDeCommandAllowed _
        )
        ' Select Case True applies only the first matching rule. The base class is still
        ' consulted afterwards with the adjusted result.
        Select Case True
            Case _
                QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) AndAlso _
                iCommand.Name = "NewRestricted"
                ' New restricted key figure from the InfoProvider area is allowed only when
                ' this element has no folder.
                ToCommandAllowed(Folder = "", cResult)
            Case iCommand.Name = "EditElement"
                ToCommandAllowed(True, cResult)
            Case iCommand.Name = "Cut"
                ' Cutting is never allowed.
                ToCommandAllowed(False, cResult)
            Case (iCommand.Name = "RemoveModelObject") AndAlso (iCommandContext.AreaType = QDeAreaType.SelectionDetail)
                ToCommandAllowed(False, cResult)
        End Select
        MyBase.CommandAllowed( _
            iCommand, _
            iCommandContext, _
            cResult _
            )
    End Sub

    Public Overrides Sub ContextMenu( _
        ByVal iCommandContext As QDbCommandContext, _
        ByRef cPopupMenu As QDePopupMenu _
        )
        If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
            ' Flags are OR'd in, so items set by the caller or the base class are kept.
            cPopupMenu = cPopupMenu Or QDePopupMenu.RestrictedNew Or _
                QDePopupMenu.EditElement Or QDePopupMenu.SaveElement
        End If
        Select Case iCommandContext.AreaType
            Case QDeAreaType.FormulaOperands : cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken
        End Select
        MyBase.ContextMenu( _
            iCommandContext, _
            cPopupMenu _
            )
    End Sub

    Public Overrides Function PasteAllowed( _
        ByVal cPasteInfo As QDbPasteInfo _
        ) As QDeRelativePositions
        ' Pasting an element into itself, or pasting with no source, yields no position.
        If cPasteInfo.SourceContains(Me) OrElse (Not cPasteInfo.SourceAvailable) Then Return QDeRelativePositions.Nil
        ' Drilldown or structure sources are rejected unless they are value types.
        If (Not cPasteInfo.SourceIsValueType) AndAlso (cPasteInfo.SourceIsDrilldown OrElse cPasteInfo.SourceIsStructure) Then Return QDeRelativePositions.Nil
        PasteAllowed = QDeRelativePositions.AboveAndBelow
        ' AndAlso ensures the IQDValueType cast runs only for value-type sources. A CellUnique
        ' source spanning more than one view is rejected.
        If cPasteInfo.SourceIsValueType AndAlso CType(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView).SelectionMode = QDeSelectionMode.CellUnique AndAlso cPasteInfo.SourceViews.Count > 1 Then Return QDeRelativePositions.Nil
    End Function

    Public ReadOnly Property Characteristic() As QDbCharacteristic Implements IQDValueType.Characteristic
        Get
            Return QDmMetaBase.MetaKeyfigure
        End Get
    End Property

    Public Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic Implements IQDValueType.DisplayCharacteristic
        Return QDmMetaBase.MetaKeyfigure
    End Function

    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        Dim lResult As IQDPropertiesKeyfigure

        ' Fallback order: the referenced key figure, then the first selection line when this
        ' is a selection space, then the shared Empty defaults.
        lResult = Keyfigure
        If lResult Is Nothing Then
            If IsSelectionSpace Then
                Return SelectionLinesSpace.Item(0)
            Else
                lResult = QDbRestrictedKeyfigure.Empty
            End If
        End If
        Return lResult
    End Function

    Public ReadOnly Property KeyFigureType() As QDeKeyFigureType Implements IQDKeyfigure.KeyFigureType
        Get
            Dim lResult As QDeKeyFigureType = QDeKeyFigureType.Nil
            ' Re-entry guard: if the referenced key figure leads back to this one, the nested
            ' call returns Nil instead of recursing without end.
            if ec then
                return lresult
            else
                ec = true
            end if
            Dim lIQDKeyfigure As IQDKeyfigure
            lIQDKeyfigure = TryCast(Keyfigure, IQDKeyfigure)
            If lIQDKeyfigure IsNot Nothing Then
                lResult = lIQDKeyfigure.KeyFigureType
            End If
            ec = false
            Return lResult
        End Get
    End Property

    Public ReadOnly Property AggregationGeneral() As QDeAggregationType Implements IQDKeyfigure.AggregationGeneral
        Get
            Dim lResult As QDeAggregationType = QDeAggregationType.Nil
            ' Same re-entry guard as KeyFigureType, with its own flag so both properties can
            ' be evaluated within each other.
            if ed then
                return lresult
            else
                ed = true
            end if
            Dim lIQDKeyfigure As IQDKeyfigure
            lIQDKeyfigure = TryCast(Keyfigure, IQDKeyfigure)
            If lIQDKeyfigure IsNot Nothing Then
                lResult = lIQDKeyfigure.AggregationGeneral
            End If
            ed = false
            Return lResult
        End Get
    End Property

    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            Dim lResult As Integer = MyBase.VersionToSave
            ' A non-default input mode other than "N", or a non-default unit conversion type,
            ' needs save version 100 or higher. For example, base 50 becomes 100 and base 120
            ' stays 120.
            If (Not InputMode.IsDefault) AndAlso Not InputMode.Value = "N" Then
                lResult = Math.Max(lResult, 100)
            End If
            If Not ConversionTypeUnit.IsDefault Then
                lResult = Math.Max(lResult, 100)
            End If
            Return lResult
        End Get
    End Property

    ''' <summary>
    ''' Always reusable: the getter ignores the stored value and the setter always stores True.
    ''' </summary>
    Public Overrides Property Reusable() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Reusable = True
            ' A request to make it non-reusable during initialization is not applied. It is
            ' recorded under "AddToRKF" instead.
            If (Not Value) AndAlso Initializing Then
                'ViewDesigner   :   Cannot add rest. key figure to structures -> not supported - db  architecture says
                ErrorBag.Add( _
                    "AddToRKF", _
                    Me _
                    )
            End If
        End Set
    End Property

    Protected Overrides Function SavePreProcess() As Boolean
        Dim lResult As Boolean = True
        ' The authorization check runs only before the first save of a new element. With no
        ' current InfoProvider it is skipped and the save goes ahead.
        If IsNew Then
            Dim lException As BExRfcException = Nothing
            Dim lRC As Integer = 0
            If Not (QDbInfoProvider.CurrentInfoProvider Is Nothing) Then
                Try
                    CommunicationFactory.RZX0.rszxComponentAuthtyCheck(QDbInfoProvider.CurrentInfoProvider.Name.Value, Name.Value, "", "", QDgEnum.ToAbap(ElementType), "01", lRC)
                Catch ex As BExRfcException
                    lException = ex
                    ' An RFC failure is mapped to a non-zero return code so GetServerError
                    ' still reports it together with the exception.
                    lRC = 20000
                End Try
                If Not QDbMessageManager.GetServerError(lRC, lException, 1, "") Then
                    ' A False result stops the save.
                    lResult = False
                End If
            End If
        End If
        Return lResult
    End Function

    Protected Overrides ReadOnly Property ReusableAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Function CallLateAllowed(ByVal iAggregation As QDeAggregationType) As Boolean Implements IQDCallLate.CallLateAllowed
        ' Call-late is refused for every aggregation type.
        Return False
    End Function


End Class

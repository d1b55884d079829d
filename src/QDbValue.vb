' QDbValue models one member of a characteristic: a name and text, an optional owning
' characteristic, constant and compound flags, and a visibility level set from authority.
' Unauthorized values get their display headers suppressed, several edit commands are blocked, and
' pooled view ids are prefixed with the parent characteristic's id. The class also presents itself
' through the selection-value interfaces, returning its name and text and fixed empty answers for
' everything else. The currency and unit subclasses fetch their conversion target from the server
' on the first Init call; until then their target properties report nothing.
Option Strict Off
Imports System.Drawing
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.selector.api

Friend Class QDbValue

  Inherits QDbNamedObject
  Implements IQDValueType, ISelSelectionValue, IQDCallLate

  ''' <summary>
  ''' Read by LowHighFlag, which reports Constant instead of Value while this is set.
  ''' </summary>
  Private mIsConstantValue As Boolean
  Private mIsCompoundValue As Boolean
  ''' <summary>
  ''' Left at the enum's default until assigned through IsValueVisibile; IsAuthorized compares it
  ''' against Unauthorized.
  ''' </summary>
  Private mIsValueVisibile As QDeValueVisibilityFromAuthority
  ''' <summary>
  ''' Assigned only in Init, so it stays Nothing for values built with the name-only or
  ''' name-and-text constructors.
  ''' </summary>
  Protected pCharacteristic As QDbCharacteristic
  ''' <summary>
  ''' Shared placeholder with an empty name and the text "(empty)", created in the shared
  ''' constructor before any shared member is first used.
  ''' </summary>
  Public Shared Empty As QDbValue

  Shared Sub New()
     Empty = New QDbValue("", "(empty)")
  End Sub

  ''' <summary>
  ''' Every constructor runs this, so each value gets the value icon whether or not a characteristic
  ''' is passed.
  ''' </summary>
  Private Sub Init(ByVal iCharacteristic As QDbCharacteristic)
     pIconId = QDgConstants.IconId.Value
     pCharacteristic = iCharacteristic
  End Sub

  ''' <summary>
  ''' No characteristic is attached here; the name goes to the base and the text starts empty.
  ''' </summary>
  Public Sub New(ByVal iName As String)
     MyBase.New(iName, "")
     Init(Nothing)
  End Sub
  Public Sub New(ByVal iName As String, ByVal iText As String)
     MyBase.New(iName, iText)
     Init(Nothing)
  End Sub

  Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String)
     Me.New(iCharacteristic, iName, "")
  End Sub

  ''' <summary>
  ''' The base is built without arguments and the name is written afterwards; the text is written
  ''' only when non-empty, so an empty iText leaves the base default text unchanged.
  ''' </summary>
  Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String, ByVal iText As String)
     MyBase.New()
     Init(iCharacteristic)
     pName.Value = iName
     If iText <> "" Then pText.Value = iText
  End Sub

  Public Overrides ReadOnly Property LowHighFlag() As QDeLowHighFlag
     Get
        If mIsConstantValue Then
           Return QDeLowHighFlag.Constant
        Else
           Return QDeLowHighFlag.Value
        End If
     End Get
  End Property

  ''' <summary>
  ''' Hides the base Name object and exposes only its string Value; the setter writes only when the
  ''' new string differs from the current one.
  ''' </summary>
  Public Property Name() As String
     Get
        Return MyBase.Name.Value
     End Get
     Set(ByVal Value As String)
        If MyBase.Name.Value <> Value Then
           MyBase.Name.Value = Value
        End If
     End Set
  End Property

  Public Property IsConstantValue() As Boolean
     Get
        Return mIsConstantValue
     End Get
     Set(ByVal Value As Boolean)
        mIsConstantValue = Value
     End Set
  End Property

  ''' <summary>
  ''' Determines whether this is a compound value of a 0HIER_NODE special variable.
  ''' </summary>
  ''' <history>
  ''' 16-08-2007    created for EVM #341560
  ''' </history>
  Public Property IsCompoundValue() As Boolean
     Get
        Return mIsCompoundValue
     End Get
     Set(ByVal Value As Boolean)
        mIsCompoundValue = Value
     End Set
  End Property

  ''' <summary>
  ''' Returns whether this value is authorized (drilldown of Characteristichierarchie)
  ''' </summary>
  Public ReadOnly Property IsAuthorized() As Boolean
     Get
        ' Relies on the enum's ordering: every level ordered before Unauthorized counts as
        ' authorized, while Unauthorized and any later level do not.
        Return mIsValueVisibile < QDeValueVisibilityFromAuthority.Unauthorized
     End Get
  End Property

  ''' <summary>
  ''' For STP visibility and usage in authorization
  ''' </summary>
  Public Property IsValueVisibile() As QDeValueVisibilityFromAuthority
     Get
        Return mIsValueVisibile
     End Get
     Set(ByVal Value As QDeValueVisibilityFromAuthority)
        mIsValueVisibile = Value
     End Set
  End Property

  Public ReadOnly Property Characteristic() As QDbCharacteristic Implements IQDValueType.Characteristic
     Get
        Return pCharacteristic
     End Get
  End Property

  ''' <summary>
  ''' Walks two levels up the view tree: the view's parent, then that parent's parent, whose model
  ''' object is taken as the display characteristic. A Nothing view returns Nothing without
  ''' asserting. A missing parent also returns Nothing, but logs the assertion. The casts throw if
  ''' the view or its parents are not QDbViewNode.
  ''' </summary>
  Public Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic Implements IQDValueType.DisplayCharacteristic
     Dim nDisplayCharacteristic As QDbCharacteristic = Nothing
     If Not iView Is Nothing Then
        Dim nViewHierVar As QDbViewNode = CType(CType(iView, QDbViewNode).Parent, QDbViewNode)
        If Not nViewHierVar Is Nothing Then
           Dim nViewAxis As QDbViewNode = CType(nViewHierVar.Parent, QDbViewNode)
           If Not nViewAxis Is Nothing Then
              nDisplayCharacteristic = CType(nViewAxis.ModelObject, QDbCharacteristic)
           End If
        End If
        Log.Debug.Assert(Not nDisplayCharacteristic Is Nothing, QDgGlobal.DisplayClassAndMethod() + "- DisplayCharacteristic not found!", "")
     End If
     Return nDisplayCharacteristic
  End Function


#Region "Simple pooling"

  ''' <summary>
  ''' Prefixes the base pool id with the parent characteristic's pool id, so the same value under
  ''' different parents is pooled separately; for example, parent id "C" and base id "V" give "C_V".
  ''' iDisplayContext must not be Nothing.
  ''' </summary>
  Public Overrides ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
     Get
        Dim nViewPoolId As String = MyBase.ViewPoolId(iDisplayContext)
        If Not iDisplayContext.ParentCharacteristic Is Nothing Then
           nViewPoolId = iDisplayContext.ParentCharacteristic.ViewPoolId(iDisplayContext) + "_" + nViewPoolId
        End If
        Return nViewPoolId
     End Get
  End Property

#End Region

  Public Overloads Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
     ' The base result is computed first, and it is only kept when the value is authorized.
     ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
     If Not IsAuthorized Then
        ToDisplayHeader = QDeToDisplayResult.Suppress
     End If
  End Function

  Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
     Get
        Select Case iDescriptionType
           ' Only the object-name description is replaced, using text pool entry "162" with
           ' "Value" as fallback; every other description type comes from the base.
           Case QDeDescriptionType.ObjectName : Return QDgGlobal.TextPool("162", "Value")
           Case Else : Return MyBase.Description(iDescriptionType)
        End Select
     End Get
  End Property

  ''' <summary>
  ''' Four commands are disallowed and all others allowed. The base then receives cResult by
  ''' reference and can still change it, so it has the final say.
  ''' </summary>
  Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
     Select Case iCommand.Name
        Case "WhereUsed" : QDgGlobal.ToCommandAllowed(False, cResult)
        Case "EditElement" : QDgGlobal.ToCommandAllowed(False, cResult)
        Case "ChangeEditDisplay" : QDgGlobal.ToCommandAllowed(False, cResult)
        Case "EditText" : QDgGlobal.ToCommandAllowed(False, cResult)
        Case Else : QDgGlobal.ToCommandAllowed(True, cResult)
     End Select
     MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
  End Sub

  Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
     ' Inside formula editing only the delete-token entry is added and the base menu is skipped;
     ' elsewhere clipboard entries are added before the base contributes its own. Flags are ORed,
     ' so bits set by the caller are kept.
     If iCommandContext.AreaType = QDeAreaType.FormulaEdit Then
        cPopupMenu = cPopupMenu Or QDePopupMenu.DeleteToken
     Else
        cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
     End If
  End Sub

  Public Overrides Function toString() As String
     ' Uses the resolved text with the Nil presentation, giving the same string as DisplayText.
     Return QDgGlobal.GetDisplayText(Name, Text.ValueResolved, QDeTechnicalNamePresentation.Nil)
  End Function

  Public Overloads Function toString(ByVal iTechnicalNamePresentation As QDeTechnicalNamePresentation) As String
     Return QDgGlobal.GetDisplayText(Name, Text.ValueResolved, iTechnicalNamePresentation)
  End Function

  'Texte im Format für Listendarstellung
  Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Nil
  ''' <summary>
  ''' Chooses how TextComboBox combines name and text; it starts as Nil.
  ''' </summary>
  Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
     Get
        Return mTechnicalNamePresentation
     End Get
     Set(ByVal Value As QDeTechnicalNamePresentation)
        mTechnicalNamePresentation = Value
     End Set
  End Property
  Public ReadOnly Property TextComboBox() As String
     Get
        ' VB resolves this call case-insensitively to the toString overload that takes a
        ' presentation.
        Return ToString(mTechnicalNamePresentation)
     End Get
  End Property

  Public ReadOnly Property DisplayText() As String
     Get
        Return QDgGlobal.GetDisplayText(Name, Text.ValueResolved, QDeTechnicalNamePresentation.Nil)
     End Get
  End Property

#Region "Implementations of ISelection.Value"

  ''' <summary>
  ''' These interface members are private, so they are reachable only through ISelSelectionValue or
  ''' ISelTexts. Attributes return empty strings, there are no children, and every setter discards
  ''' its value.
  ''' </summary>
  Private Function AttributeKey(ByVal iAttributeName As String) As String Implements ISelSelectionValue.AttributeKey
     Return ""
  End Function

  Private Function AttributeText(ByVal iAttributeName As String) As String Implements ISelSelectionValue.AttributeText
     Return ""
  End Function

  Private Property Children() As ISelSelectionValues Implements ISelSelectionValue.Children
     Get
        Return Nothing
     End Get
     Set(ByVal Value As ISelSelectionValues)
     End Set
  End Property

  Private Property TechName() As String Implements ISelSelectionValue.TechName
     Get
        ' The technical name is the value's Name; assigning through the interface changes nothing.
        Return Name
     End Get
     Set(ByVal Value As String)
     End Set
  End Property

  Private Property LongText() As String Implements ISelTexts.LongText
     Get
        ' Uses Text.Value rather than the ValueResolved used for display. MediumText and ShortText
        ' both return this same long text.
        Return Text.Value
     End Get
     Set(ByVal Value As String)
     End Set
  End Property

  Private Property MediumText() As String Implements ISelTexts.MediumText
     Get
        Return LongText
     End Get
     Set(ByVal Value As String)
     End Set
  End Property

  Private Property ShortText() As String Implements ISelTexts.ShortText
     Get
        Return LongText
     End Get
     Set(ByVal Value As String)
     End Set
  End Property



#End Region

 ''' <summary>
 ''' InternalValue, InternalValueNC and ExternalValueNC all return the technical name unchanged.
 ''' </summary>
 Public ReadOnly Property InternalValue() As String
   Get
     Return TechName
   End Get
 End Property

 Public ReadOnly Property InternalValueNC() As String
   Get
     Return TechName
   End Get
 End Property


 Public ReadOnly Property ExternalValueNC() As String
   Get
     Return TechName
   End Get
 End Property

 ''' <summary>
 ''' Always reports "0HIER_NODE"; assignments are ignored.
 ''' </summary>
 Public Property NodeIObjName() As String
   Get
     Return "0HIER_NODE"
   End Get
   Set(ByVal Value As String)
   End Set
 End Property
 ''' <summary>
 ''' Always False; assignments are ignored.
 ''' </summary>
 Public Property IsLeafNode() As Boolean
   Get
     Return False
   End Get
   Set(ByVal Value As Boolean)
   End Set
 End Property

 Public Function CallLateAllowed(ByVal iAggregation As com.sap.bi.et.QueryDesigner.QDeAggregationType) As Boolean Implements com.sap.bi.et.QueryDesigner.IQDCallLate.CallLateAllowed
   ' Allowed for every aggregation type.
   Return True
 End Function

End Class

''' <summary>
''' Translation-type value whose target currency comes from the server. Callers must run Init before
''' reading TargetCurrency or the From flags.
''' </summary>
Friend Class QDbValueTranslationTypeCurrency
 Inherits QDbValue

 ''' <summary>
 ''' Fixed target currency when the server names one; otherwise Nothing.
 ''' </summary>
 Private mTargetCurrency As IQDNamedObject = Nothing
 Private mTargetCurrencyFromInfoObject As Boolean = False
 Private mTargetCurrencyFromVariable As Boolean = False
 ''' <summary>
 ''' Guards Init so the server is queried at most once per instance.
 ''' </summary>
 Private mTargetCurrencyLoaded As Boolean = False
 Public TargetCurrencyVariables As QDcVariable
 Public ReadOnly Property TargetCurrency() As IQDNamedObject
  Get
   Return mTargetCurrency
  End Get
 End Property
 ''' <summary>
 ''' True when any of the three sources is present; before Init it is False, because all three start
 ''' empty.
 ''' </summary>
 Public ReadOnly Property ProvidesTargetCurrency() As Boolean
  Get
   Return TargetCurrency IsNot Nothing OrElse TargetCurrencyFromInfoObject OrElse TargetCurrencyFromVariable
  End Get
 End Property
 Public ReadOnly Property TargetCurrencyFromInfoObject() As Boolean
  Get
   Return mTargetCurrencyFromInfoObject
  End Get
 End Property
 Public ReadOnly Property TargetCurrencyFromVariable() As Boolean
  Get
   Return mTargetCurrencyFromVariable
  End Get
 End Property
 Public ReadOnly Property TargetCurrencyLoaded() As Boolean
  Get
   Return mTargetCurrencyLoaded
  End Get
 End Property

 Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String, ByVal iText As String)
  MyBase.New(iCharacteristic, iName, iText)
  ' The collection is named after the class plus "::TargetCurrencyVariables".
  TargetCurrencyVariables = New QDcVariable(GetType(QDbValueTranslationTypeCurrency).Name + "::" + "TargetCurrencyVariables")
 End Sub

 ''' <summary>
 ''' The loaded flag is set whatever GetTargetCurrency returns, so a failed request is not retried
 ''' on a later Init call.
 ''' </summary>
 Public Sub Init()
  If Not mTargetCurrencyLoaded Then
   GetTargetCurrency()
   mTargetCurrencyLoaded = True
  End If
 End Sub

 ''' <summary>
 ''' Requests member dependencies for this value with method "1CTTNM", sending Name as the object
 ''' version and only active objects. The result is True only on the empty-name path. On success the
 ''' fields are not cleared before parsing; Init calls this only once, so they start from their
 ''' initial values.
 ''' </summary>
 Private Function GetTargetCurrency() As Boolean
  Dim nMethod As String = "1CTTNM"
  Dim nObjectVers As String = Name
  Dim nOnlyActive As String = "X"
  Dim nLanguage As String = "1"
  Dim nTXTLGIMPORT As New RSZX_IPAR_MEMBER_TEXT_GETTable
  Dim nTXTLGIMPORTRow As New RSZX_IPAR_MEMBER_TEXT_GET
  Dim nReturn As Boolean
  Dim nErrorCode As Integer
  Dim nException As BExRfcException

  ' With no name there is nothing to query, so every target is reset and no server call is made.
  If Name = "" Then
   mTargetCurrency = Nothing
   mTargetCurrencyFromInfoObject = False
   mTargetCurrencyFromVariable = False
   TargetCurrencyVariables.Clear()
   nReturn = True
  Else
    'Parameter für E02-Build.
    nTXTLGIMPORTRow.SELTP = "1" ' 1 = only values; note this as a field because of automatic code generation
    ' The import table carries exactly one row.
    nTXTLGIMPORT.Add(nTXTLGIMPORTRow)
    ' Reset, so GetServerError receives an exception only when the Catch below assigns one.
    nException = Nothing
    ' Both branches run the same request and parsing; they differ only in the call used and the
    ' row type returned.
    If QDgCapabilities.IsInterface740InUse Then
      Dim nRSR_X_DEPTable As RSR_X_DEPTable = New RSR_X_DEPTable
      Try
        CommunicationFactory.RZX0.rszxMemberTextGet740(nMethod, nObjectVers, Nothing, Nothing, Nothing, nOnlyActive, _
         Nothing, nLanguage, Nothing, Nothing, nTXTLGIMPORT, Nothing, nRSR_X_DEPTable, nErrorCode)
      Catch nException
        ' Catch assigns the exception to nException and sets nErrorCode, so the check below
        ' handles thrown and reported errors the same way.
        nErrorCode = 20000
      End Try
      ' Rows are parsed only when the error check passes and at least one row came back; otherwise
      ' all targets are reset.
      If QDbMessageManager.GetServerError(nErrorCode, nException, 1, "") AndAlso nRSR_X_DEPTable.Count > 0 Then
        For Each nRSRDEP As RSR_X_DEP In nRSR_X_DEPTable
          ' Each row is dispatched on its CHANM, and rows with other names are ignored. If several
          ' 0CURRENCY rows arrive, the last one wins.
          If nRSRDEP.CHANM = "0CURRENCY" Then
            mTargetCurrency = QDmMetaBase.MetaCurrency.CreateValue(nRSRDEP.CHAVL_EXT, nRSRDEP.TXTSH)
          ElseIf nRSRDEP.CHANM = "0IOBJNM" Then
            mTargetCurrencyFromInfoObject = True
          ElseIf nRSRDEP.CHANM.StartsWith("1VARIABLE") Then
            ' Set to True only by an exact "1VARIABLE" row. Because it is reassigned for every row
            ' with that prefix, rows "1VARIABLE" then "1VARIABLE_X" leave it False, while both
            ' still add their variables.
            mTargetCurrencyFromVariable = nRSRDEP.CHANM = "1VARIABLE"
            ' CHAVL_INT is used as the variable uid; a uid that resolves to no variable is
            ' skipped.
            Dim nVariable As QDbVariable = QDbVariable.GetVariableFromUid(nRSRDEP.CHAVL_INT, "0")
            If nVariable IsNot Nothing Then
              TargetCurrencyVariables.Add(nVariable, True)
            End If
          End If
        Next
      Else
        ' A failed call or an empty result clears every target, including variables.
        mTargetCurrency = Nothing
        mTargetCurrencyFromInfoObject = False
        mTargetCurrencyFromVariable = False
        TargetCurrencyVariables.Clear()
      End If
    Else
      ' Same request and parsing through the older call, whose rows have the same fields used
      ' here.
      Dim nRSRDEPTable As RSRDEPTable = New RSRDEPTable
      Try
        CommunicationFactory.RZX0.rszxMemberTextGet(nMethod, nObjectVers, Nothing, Nothing, Nothing, nOnlyActive, _
         Nothing, nLanguage, Nothing, Nothing, nTXTLGIMPORT, Nothing, nRSRDEPTable, nErrorCode)
      Catch nException
        ' Same error handling as the 740 branch.
        nErrorCode = 20000
      End Try
      ' Same dispatch as above: a fixed currency, the info-object flag, or variables.
      If QDbMessageManager.GetServerError(nErrorCode, nException, 1, "") AndAlso nRSRDEPTable.Count > 0 Then
        For Each nRSRDEP As RSRDEP In nRSRDEPTable
          If nRSRDEP.CHANM = "0CURRENCY" Then
            mTargetCurrency = QDmMetaBase.MetaCurrency.CreateValue(nRSRDEP.CHAVL_EXT, nRSRDEP.TXTSH)
          ElseIf nRSRDEP.CHANM = "0IOBJNM" Then
            mTargetCurrencyFromInfoObject = True
          ElseIf nRSRDEP.CHANM.StartsWith("1VARIABLE") Then
            ' Same exact-match rule: later prefixed rows can reset the flag to False.
            mTargetCurrencyFromVariable = nRSRDEP.CHANM = "1VARIABLE"
            Dim nVariable As QDbVariable = QDbVariable.GetVariableFromUid(nRSRDEP.CHAVL_INT, "0")
            If nVariable IsNot Nothing Then
              TargetCurrencyVariables.Add(nVariable, True)
            End If
          End If
        Next
      Else
        ' Failure or no rows clears all targets.
        mTargetCurrency = Nothing
        mTargetCurrencyFromInfoObject = False
        mTargetCurrencyFromVariable = False
        TargetCurrencyVariables.Clear()
      End If
    End If
  End If
  Return nReturn
 End Function

End Class

''' <summary>
''' Unit counterpart of the currency class: the same lazy, one-time server lookup, but for a target
''' unit.
''' </summary>
Friend Class QDbValueTranslationTypeUnit
 Inherits QDbValue

 Private mTargetUnit As IQDNamedObject = Nothing
 Private mTargetUnitFromInfoObject As Boolean = False
 Private mTargetUnitFromVariable As Boolean = False
 ''' <summary>
 ''' Guards Init so the unit lookup runs at most once per instance.
 ''' </summary>
 Private mTargetUnitLoaded As Boolean = False
 Public TargetUnitVariables As QDcVariable
 Public ReadOnly Property TargetUnit() As IQDNamedObject
  Get
   Return mTargetUnit
  End Get
 End Property
 ''' <summary>
 ''' True once a fixed unit, the info-object flag or the variable flag is present; False before
 ''' Init.
 ''' </summary>
 Public ReadOnly Property ProvidesTargetUnit() As Boolean
  Get
   Return TargetUnit IsNot Nothing OrElse TargetUnitFromInfoObject OrElse TargetUnitFromVariable
  End Get
 End Property
 Public ReadOnly Property TargetUnitFromInfoObject() As Boolean
  Get
   Return mTargetUnitFromInfoObject
  End Get
 End Property
 Public ReadOnly Property TargetUnitFromVariable() As Boolean
  Get
   Return mTargetUnitFromVariable
  End Get
 End Property
 Public ReadOnly Property TargetUnitLoaded() As Boolean
  Get
   Return mTargetUnitLoaded
  End Get
 End Property

 Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iName As String, ByVal iText As String)
  MyBase.New(iCharacteristic, iName, iText)
  ' Named after the class plus "::TargetUnitVariables".
  TargetUnitVariables = New QDcVariable(GetType(QDbValueTranslationTypeUnit).Name + "::" + "TargetUnitVariables")
 End Sub

 ''' <summary>
 ''' Marks the lookup as loaded even when it fails, so it is not repeated.
 ''' </summary>
 Public Sub Init()
  If Not mTargetUnitLoaded Then
   GetTargetUnit()
   mTargetUnitLoaded = True
  End If
 End Sub

 ''' <summary>
 ''' Same request as the currency lookup but with method "1UOMNM"; it likewise returns True only for
 ''' an empty name.
 ''' </summary>
 Private Function GetTargetUnit() As Boolean
  Dim nMethod As String = "1UOMNM"
  Dim nObjectVers As String = Name
  Dim nOnlyActive As String = "X"
  Dim nLanguage As String = "1"
  Dim nTXTLGIMPORT As New RSZX_IPAR_MEMBER_TEXT_GETTable
  Dim nTXTLGIMPORTRow As New RSZX_IPAR_MEMBER_TEXT_GET
  Dim nReturn As Boolean
  Dim nErrorCode As Integer
  Dim nException As BExRfcException

  ' An empty name resets everything without contacting the server.
  If Name = "" Then
   mTargetUnit = Nothing
   mTargetUnitFromInfoObject = False
   mTargetUnitFromVariable = False
   TargetUnitVariables.Clear()
   nReturn = True
  Else
    'Parameter für E02-Build.
    nTXTLGIMPORTRow.SELTP = "1" ' 1 = only values; note this as a field because of automatic code generation
    nTXTLGIMPORT.Add(nTXTLGIMPORTRow)
    nException = Nothing
    ' Chooses between the 740 call and the older call; the parsing is identical in both.
    If QDgCapabilities.IsInterface740InUse Then
      Dim nRSR_X_DEPTable As RSR_X_DEPTable = New RSR_X_DEPTable
      Try
        CommunicationFactory.RZX0.rszxMemberTextGet740(nMethod, nObjectVers, Nothing, Nothing, Nothing, nOnlyActive, _
         Nothing, nLanguage, Nothing, Nothing, nTXTLGIMPORT, Nothing, nRSR_X_DEPTable, nErrorCode)
      Catch nException
        ' The caught exception and this error code both go into GetServerError.
        nErrorCode = 20000
      End Try
      ' Rows are parsed only on a passing check with at least one row.
      If QDbMessageManager.GetServerError(nErrorCode, nException, 1, "") AndAlso nRSR_X_DEPTable.Count > 0 Then
        For Each nRSRDEP As RSR_X_DEP In nRSR_X_DEPTable
          ' A "0UNIT" row becomes a unit value built from its external value and short text; the
          ' last such row wins.
          If nRSRDEP.CHANM = "0UNIT" Then
            mTargetUnit = QDmMetaBase.MetaUnit.CreateValue(nRSRDEP.CHAVL_EXT, nRSRDEP.TXTSH)
          ElseIf nRSRDEP.CHANM = "0IOBJNM" Then
            mTargetUnitFromInfoObject = True
          ElseIf nRSRDEP.CHANM.StartsWith("1VARIABLE") Then
            ' Only an exact "1VARIABLE" name sets the flag, and each prefixed row reassigns it.
            mTargetUnitFromVariable = nRSRDEP.CHANM = "1VARIABLE"
            Dim nVariable As QDbVariable = QDbVariable.GetVariableFromUid(nRSRDEP.CHAVL_INT, "0")
            If nVariable IsNot Nothing Then
              TargetUnitVariables.Add(nVariable, True)
            End If
          End If
        Next
      Else
        ' Failure or an empty result clears all unit targets.
        mTargetUnit = Nothing
        mTargetUnitFromInfoObject = False
        mTargetUnitFromVariable = False
        TargetUnitVariables.Clear()
      End If
    Else
      Dim nRSRDEPTable As RSRDEPTable = New RSRDEPTable
      Try
        CommunicationFactory.RZX0.rszxMemberTextGet(nMethod, nObjectVers, Nothing, Nothing, Nothing, nOnlyActive, _
         Nothing, nLanguage, Nothing, Nothing, nTXTLGIMPORT, Nothing, nRSRDEPTable, nErrorCode)
      Catch nException
        nErrorCode = 20000
      End Try
      ' Older-interface path with the same checks and dispatch.
      If QDbMessageManager.GetServerError(nErrorCode, nException, 1, "") AndAlso nRSRDEPTable.Count > 0 Then
        For Each nRSRDEP As RSRDEP In nRSRDEPTable
          If nRSRDEP.CHANM = "0UNIT" Then
            mTargetUnit = QDmMetaBase.MetaUnit.CreateValue(nRSRDEP.CHAVL_EXT, nRSRDEP.TXTSH)
          ElseIf nRSRDEP.CHANM = "0IOBJNM" Then
            mTargetUnitFromInfoObject = True
          ElseIf nRSRDEP.CHANM.StartsWith("1VARIABLE") Then
            mTargetUnitFromVariable = nRSRDEP.CHANM = "1VARIABLE"
            Dim nVariable As QDbVariable = QDbVariable.GetVariableFromUid(nRSRDEP.CHAVL_INT, "0")
            If nVariable IsNot Nothing Then
              TargetUnitVariables.Add(nVariable, True)
            End If
          End If
        Next
      Else
        ' Same reset on failure or when no rows come back.
        mTargetUnit = Nothing
        mTargetUnitFromInfoObject = False
        mTargetUnitFromVariable = False
        TargetUnitVariables.Clear()
      End If
    End If
  End If
  Return nReturn
 End Function

End Class

' Models a calculated key figure as a reusable formula element, with a shared Empty prototype
' holding its default property values. Load narrows the elements loaded for an InfoProvider to
' this class, and Create reuses or builds the instance registered under a Uid. Both constructors
' run Init after the base constructor, fixing type, icon, required tables and the aggregation
' call-late flag. FromTable stores the row's folder, which later gates the NewCalculated command.
' SavePreProcess runs a server authority check for new elements before converting tokens to
' formula lines, and the call-late checks ask every IQDCallLate operand whether this element's
' aggregation fits, recursing through nested formulas.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Math
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0

#If debug Then
Imports System.Diagnostics
#End If

Partial Class QDbCalculatedKeyfigure
    Inherits QDbFormula
    Implements IQDValueType, IQDCallLate
    Implements IQDKeyfigure

    ''' <summary>
    ''' Shared prototype built once by the shared constructor; EmptyInstance returns it, and
    ''' PropertyParent returns it for every property.
    ''' </summary>
    Public Shared Empty As QDbCalculatedKeyfigure

    ''' <summary>
    ''' Runs once before the class is first used; the texts come from TextPool by key, with the
    ''' literal used as fallback.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbCalculatedKeyfigure
        Empty.Name.Value = ""
        Empty.Text.Value = TextPool("247", "New calculated keyfigure")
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

    ''' <summary>
    ''' Information where CAL key figure belongs to, set during table load.
    ''' </summary>
    Private mFolder As String
    ''' <summary>
    ''' Stays Nothing until FromTable reads a COMPIC row; CommandAllowed allows NewCalculated in an
    ''' InfoProvider area only while this is empty.
    ''' </summary>
    Public ReadOnly Property Folder() As String Implements IQDKeyfigure.Folder
        Get
            Return mFolder
        End Get
    End Property

    ''' <summary>
    ''' Asks the base loader for all elements of the CalculatedKeyfigure type, then copies only real
    ''' QDbCalculatedKeyfigure instances into a new collection; any other class is dropped, and no
    ''' match gives an empty collection.
    ''' </summary>
    Public Shared Function Load(ByVal iInfoProvider As QDbInfoProvider) As QDcElement
        Const EH As String = "QDbCalculatedKeyfigure::Load"
        Dim lElement As QDcElement = New QDcElement(EH)

        Dim wKeyFigures As QDcElement = QDbElement.Load(iInfoProvider, QDeElementType.CalculatedKeyfigure)

        Dim wElement As QDbElement
        For Each wElement In wKeyFigures
            If TypeOf wElement Is QDbCalculatedKeyfigure Then
                lElement.Add(wElement, False)
            End If
        Next

        Return lElement
    End Function

    ''' <summary>
    ''' Called by both constructors after the base constructor has run, so these values override
    ''' whatever the base set; LastChanged starts equal to Created, and late aggregation is switched
    ''' on.
    ''' </summary>
    Private Sub Init()
        pElementType = QDeElementType.CalculatedKeyfigure
        pElementSubType = QDeElementType.CalculatedKeyfigure
        pIconId = QDgConstants.IconId.CalculatedKeyfigure
        pRequiredTables = QueryTableName.RSZ_X_COMPIC Or _
                          QueryTableName.RSZ_X_FORMULA
        Me.Reusable = True
        Me.Created = QDsChangeData.Create
        Me.LastChanged = Me.Created
        pParseTextForVariables = True
        Me.AggregationCallLate.Value = True
    End Sub

    Public Sub New(Optional ByVal iIsInverse As Boolean = False)
        MyBase.New(iIsInverse)
        Init()
    End Sub

    Public Sub New(ByVal iUid As String, Optional ByVal iIsInverse As Boolean = False)
        MyBase.New(iUid, iIsInverse)
        Init()
    End Sub

    ''' <summary>
    ''' Looks the Uid up in the shared Elements registry so one Uid maps to one object: an existing
    ''' instance is returned as is, a missing one is created, and one of another class raises
    ''' QDxElementException carrying its text, Uid and type name.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbCalculatedKeyfigure
        Const EH As String = "QDbCalculatedKeyfigure.Create"
        Dim lElement As QDbElement = Elements(iUid)
        If lElement Is Nothing Then
            lElement = New QDbCalculatedKeyfigure(iUid)
        Else
            If Not TypeOf lElement Is QDbCalculatedKeyfigure Then
                Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                              lElement.Text.Value, lElement.Uid, lElement.GetType.Name, "QDbCalculatedKeyfigure")) With {.Uid = lElement.Uid}
            End If
        End If
        Return DirectCast(lElement, QDbCalculatedKeyfigure)
    End Function

    ''' <summary>
    ''' The base reads the shared COMPIC columns first; only the folder is specific to this class.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isCompIc As RSZ_X_COMPIC, _
                                      ByVal iElements As QDcElement)
        Const EH As String = "QDbCalculatedKeyfigure.FromTable#COMPIC"
        MyBase.FromTable(isCompIc, iElements)
        mFolder = isCompIc.FOLDER
    End Sub


    ''' <summary>
    ''' Type of icon depending on visibility
    ''' </summary>
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' "X" gives the very hidden icon and "Y" the hidden one; any other resolved value,
            ' including the empty default of Empty, falls through to the normal icon.
            Select Case Me.Hidden.ValueResolved
                Case "X"
                    Return QDgConstants.IconId.CalculatedKeyfigureVeryHidden
                Case "Y"
                    Return QDgConstants.IconId.CalculatedKeyfigureHidden
            End Select
            Return QDgConstants.IconId.CalculatedKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' Only these three description types have texts of their own; every other type is answered by
    ''' the base.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return TextPool("176", "Calculated keyfigure")
                Case QDeDescriptionType.SaveCommandText
                    Return TextPool("ZVU", "Save calculated keyfigure")
                Case QDeDescriptionType.SaveAsCommandText
                    Return TextPool("ZVG", "Save calculated keyfigure as...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property IsKeyfigure() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                        ByVal iCommandContext As QDbCommandContext, _
                                        ByRef cResult As QDeCommandAllowed)
        Const EH As String = "QDbCalculatedKeyfigure.CommandAllowed"
        ' The InfoProvider area test applies only to NewCalculated, which is allowed there just
        ' when Folder is empty; EditElement follows IsEditable in any area and Cut is always
        ' refused. The base then runs on the same ByRef result and can change it further.
        If AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) AndAlso iCommand.Name = "NewCalculated" Then
            ToCommandAllowed(Me.Folder = "", cResult)
        ElseIf iCommand.Name = "EditElement" Then
            ToCommandAllowed(Me.IsEditable, cResult)
        ElseIf iCommand.Name = "Cut" Then
            ToCommandAllowed(False, cResult)
        End If

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, _
                                     ByRef cPopupMenu As QDePopupMenu)
        ' Flags are ORed into the menu the caller passed, so existing entries are kept and the
        ' base can still add its own afterwards.
        If AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.CalculatedNew Or QDePopupMenu.EditElement _
                Or QDePopupMenu.SaveElement
        End If
        Select Case iCommandContext.AreaType
            Case QDeAreaType.FormulaOperands
                cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken
        End Select

        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <summary>
    ''' Always the meta key figure characteristic, whatever the element holds.
    ''' </summary>
    Public ReadOnly Property Characteristic() As QDbCharacteristic Implements IQDKeyfigure.Characteristic
        Get
            Return QDmMetaBase.MetaKeyfigure
        End Get
    End Property

    ''' <summary>
    ''' The view is ignored; the result is the same as Characteristic.
    ''' </summary>
    Public Function DisplayCharacteristic(ByVal iView As IQDView) As QDbCharacteristic Implements IQDKeyfigure.DisplayCharacteristic
        Return QDmMetaBase.MetaKeyfigure
    End Function


#Region "Element Properties"

    ''' <summary>
    ''' Every property gets the shared Empty prototype as parent, whatever property is asked for.
    ''' </summary>
    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        Return Empty
    End Function
#End Region

    ''' <summary>
    ''' Max means the base version is never lowered, only raised to at least 100 when InputMode is
    ''' set to something other than "N" or ConversionTypeUnit is set; for example, base 90 with
    ''' InputMode "U" gives 100, while base 120 stays 120.
    ''' </summary>
    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            Dim lVersion As Integer = MyBase.VersionToSave
            If Not InputMode.IsDefault AndAlso Not InputMode.Value = "N" Then
                lVersion = Max(lVersion, 100)
            End If
            If Not ConversionTypeUnit.IsDefault Then
                lVersion = Max(lVersion, 100)
            End If
            Return lVersion
        End Get
    End Property

    ''' <summary>
    ''' Only new elements are checked, and only while a current InfoProvider exists; otherwise lOK
    ''' stays True. An RFC exception is caught and turned into return code 20000, so both outcomes
    ''' pass through GetServerError, and a False from it makes the save return False.
    ''' </summary>
    Protected Overrides Function SavePreProcess() As Boolean
        Const EH As String = "QDbCalculatedKeyfigure.SavePreProcess"
        Dim lOK As Boolean = True

        If Me.IsNew Then
            Dim lRfcE As BExRfcException = Nothing
            Dim lRetCode As Integer = 0
            If Not QDbInfoProvider.CurrentInfoProvider Is Nothing Then
                Try
                    CommunicationFactory.RZX0.rszxComponentAuthtyCheck(QDbInfoProvider.CurrentInfoProvider.Name.Value, _
                                                        Me.Name.Value, _
                                                        "", _
                                                        "", _
                                                        ToAbap(ElementType), _
                                                        "01", _
                                                        lRetCode)
                Catch ex As BExRfcException
                    lRfcE = ex
                    lRetCode = 20000
                End Try

                If Not QDbMessageManager.GetServerError(lRetCode, lRfcE, 1, "") Then
                    lOK = False
                End If
            End If
        End If

        ' Tokens become formula lines only after a passed check and when at least one token
        ' exists; UsingRefresh below runs whatever the outcome.
        If lOK AndAlso Not Tokens Is Nothing AndAlso Tokens.Count > 0 Then
            TokensToFormulaLines()
        End If
        UsingRefresh()

        Return lOK
    End Function

    Private Function Abort() As Boolean
        Const EH As String = "QDbCalculatedKeyfigure.Abort"

        QDgGlobal.MessageBox( _
            "This is the situation where Calculated Keyfigures get corrupted on server!" & vbNewLine & _
            "To prevent this, the programm will cause a runtime error after you press OK." & vbNewLine & _
            "Please click on the link in the following popup and send the displayed log for further " & _
                "insvestigation." & vbNewLine & _
            "Please describe as detailed as possible all actions you have done before the error" & _
                " happened!", "Intended program abend", _
            MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, _
            MessageBoxOptions.DefaultDesktopOnly)

        DirectCast(Nothing, Object).ToString() '<- cause intended runtime error
        Return False
    End Function

#Region "IQDCallLate Members"

    ''' <summary>
    ''' Reusable is always allowed for this class.
    ''' </summary>
    Protected Overrides ReadOnly Property ReusableAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The getter ignores the stored value and always returns True; the setter still forwards to
    ''' the base, so the base's own state follows what callers set.
    ''' </summary>
    Public Overrides Property Reusable() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
            'it is reusable in infocube, query and elsewhere
            MyBase.Reusable = Value
        End Set
    End Property

    ''' <summary>
    ''' Passing Nothing makes the checker use this element's own tokens.
    ''' </summary>
    Public Overrides Function CallLateAllowed() As Boolean
        Return CallLateAllowedChecker(Nothing)
    End Function

    Public Function CallLateAllowedChecker(ByVal iTokens As QDcFormulaToken) As Boolean
        Const EH As String = "QDbCalculatedKeyfigure.CallLateAllowedChecker"
        ' Each token whose model object implements IQDCallLate is asked with this element's
        ' aggregation exception, and the first refusal stops the loop; other tokens are ignored,
        ' and an empty list returns True. A token holding another calculated key figure reaches
        ' its CallLateAllowed overload, which repeats this walk on its own tokens, so nested
        ' formulas are checked level by level.
        Dim lOK As Boolean = True
        Dim lICallLate As IQDCallLate = Nothing
        Dim lAgg As QDeAggregationType = QDeAggregationType.Nil

        lAgg = ToAggregationType(AggregationException.Value)

        Dim lToken As QDbFormulaToken = Nothing
        If iTokens Is Nothing Then iTokens = Tokens
        'Parse all sub trees of formula (because this method is invoked from element list
        '(see SAP note 688417) that ends for overall aggregation "SUM" 'Sum of children' 'Sum'
        '(We don't support checking for aggregations "Summation by Query" and "Only Summation" (Condition: Type of values = Currency))
        For Each lToken In iTokens
            If TypeOf lToken.ModelObject Is IQDCallLate Then
                lICallLate = DirectCast(lToken.ModelObject, IQDCallLate)
                lOK = lOK AndAlso lICallLate.CallLateAllowed(lAgg)
                If Not lOK Then Exit For
            End If
        Next
        Return lOK
    End Function

    ''' <summary>
    ''' Is a calculated key figure call late?
    ''' </summary>
    Private Overloads Function CallLateAllowed(ByVal iAggregation As QDeAggregationType) As Boolean Implements IQDCallLate.CallLateAllowed
        ' OnlySummation is treated as Summation before the comparison. Late aggregation is then
        ' allowed only when the caller's aggregation equals this element's own aggregation
        ' exception and its own operands allow it through the parameterless check; for example, a
        ' caller passing OnlySummation to an element whose exception maps to Summation goes on to
        ' the operand check.
        Dim lOK As Boolean = False

        'The aggregation "Only Summation" (Condition: Type of values = Currency) we do NOT 
        'support currently, so LATE is not allowed in these cases
        'Replace this one with SUM
        Select Case iAggregation
            Case QDeAggregationType.OnlySummation
                iAggregation = QDeAggregationType.Summation
        End Select

        lOK = _
            iAggregation = ToAggregationType(AggregationException.Value)

        If lOK Then
            lOK = Me.CallLateAllowed
        End If
        Return lOK
    End Function

#End Region

#Region "IQDKeyFigure implementation"

    ''' <summary>
    ''' Fixed answers for every calculated key figure: unit or quantity type and no general
    ''' aggregation.
    ''' </summary>
    Public ReadOnly Property KeyFigureType() As QDeKeyFigureType Implements IQDKeyfigure.KeyFigureType
        Get
            Return QDeKeyFigureType.UnitOrQuantity
        End Get
    End Property

    Public ReadOnly Property AggregationGeneral() As QDeAggregationType Implements IQDKeyfigure.AggregationGeneral
        Get
            Return QDeAggregationType.Nil
        End Get
    End Property
#End Region

End Class

' Creates a new variable and inserts it into the variable list of a characteristic, of the text
' container or of the formula container. ExecuteCommand takes that container and the insert
' position from a preset VariableCharacteristic or from the first view of the current context,
' fills in default values, and marks the variable for editing. UpdateVisibleState runs a backend
' authority check once per instance. The stored result, exposed as CreateVarAuthtyCheck, decides
' whether the command is enabled.
#Region "Imports"

Imports System.ComponentModel
Imports System.Windows.Forms

Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common.BExFileServices
Imports appl = com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExClient
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.BExSelectorAPI
Imports c_api = com.sap.bi.et.BExSelectorAPI
Imports com.sap.bi.et.Communication.RSRA
Imports com.sap.bi.et.BExSharedImageList
Imports com.sap.bi.et.BExCAControls.Global
Imports sapbi = com.sap.internal.bi

#End Region

''' --------------------------------------------------------------------------------
''' <summary>
''' Command for new variable creation
''' </summary>
''' --------------------------------------------------------------------------------
Partial Friend Class QDbCommandNewVariable
    Inherits QDbCommandBase

#Region "Member Variables"
    ''' <summary>
    ''' Target container for the new variable. When it is already set at execution, the view context
    ''' is ignored and the variable goes to position 0. ExecuteCommand also writes it and never
    ''' resets it, so a later execution of the same instance uses it as a preset.
    ''' </summary>
    Private mVariableCharacteristic As QDbCharacteristic
    ''' <summary>
    ''' The variable created by the last execution (or the selected one it was placed after).
    ''' </summary>
    Private mVariableCreated As QDbVariable
    ''' <summary>
    ''' Stays True until the authority check has run. It is cleared without a backend call when
    ''' B4HanaMode reports hanamode_none.
    ''' </summary>
    Private mBackendCheck As Boolean = True
    ''' <summary>
    ''' Authority result: 0 leaves enabling to the base class, and any other value disables the
    ''' command. It is forced to 1 when B4HanaMode reports hanamode_none.
    ''' </summary>
    Private mCreateVarAuthtyCheck As Integer = 0
#End Region

#Region "Constructors/Destructors"

    Protected Overrides Sub Init()
        Init("NewVariable", QDgConstants.IconId.NewQuery, "106", "New variable...")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Not undoable and context dependent, because the target comes from the current selection.
        pIsUndoable = False
        pIsContextDependent = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property CreateVarAuthtyCheck() As Integer
        Get
            Return mCreateVarAuthtyCheck
        End Get
    End Property

    Public Property VariableCharacteristic() As QDbCharacteristic
        Get
            Return mVariableCharacteristic
        End Get
        Set(ByVal Value As QDbCharacteristic)
            mVariableCharacteristic = Value
        End Set
    End Property

    Public ReadOnly Property VariableCreated() As QDbVariable
        Get
            Return mVariableCreated
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' With a variable selected, the new one goes directly after it. Example: the selected variable
    ''' is at index 2, so lInsertPos is 3. With a variable collection node selected, the new one
    ''' goes first. If the selected object is neither and no container is preset, nothing is created
    ''' and False is returned.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lView As IQDView = CurrentCommandContext.FirstView
        Dim lInsertPos As Integer
        If mVariableCharacteristic IsNot Nothing Then
            lInsertPos = 0
        ElseIf TypeOf lView.ModelObject Is QDbVariable Then
            mVariableCreated = CType(lView.ModelObject, QDbVariable)
            ' Type "3" variables live in MetaText and type "4" variables in MetaFormula. All
            ' others belong to their own characteristic.
            If mVariableCreated.VariableType.Value = "3" Then
                mVariableCharacteristic = QDmMetaBase.MetaText
            ElseIf mVariableCreated.VariableType.Value = "4" Then
                mVariableCharacteristic = QDmMetaBase.MetaFormula
            Else
                mVariableCharacteristic = mVariableCreated.Characteristic
            End If
            lInsertPos = mVariableCharacteristic.Variables.IndexOf(mVariableCreated) + 1
        ElseIf TypeOf lView.ModelObject Is QDcVariable Then
            Dim lContext As QDcVariable = CType(lView.ModelObject, QDcVariable)
            mVariableCharacteristic = CType(lContext.CollectionParent, QDbCharacteristic)
            lInsertPos = 0
            ' Expands the collection node on the next refresh so the inserted child becomes
            ' visible.
            lView.ModelObject.ExpandOnNextRefresh = True
        End If

        Dim lRet As Boolean
        If mVariableCharacteristic IsNot Nothing Then
            mVariableCreated = New QDbVariable(mVariableCharacteristic)
            ' The container sets the defaults: formula gives type "4" with text length 32, text
            ' gives type "3" with length 60, and anything else gives type "1" with no length set.
            If TypeOf mVariableCharacteristic Is QDmFormula Then
                mVariableCreated.VariableType.Value = "4"
                mVariableCreated.TextLength.Value = 32
            ElseIf TypeOf mVariableCharacteristic Is QDmText Then
                mVariableCreated.VariableType.Value = "3"
                mVariableCreated.TextLength.Value = 60
            Else
                mVariableCreated.VariableType.Value = "1"
            End If
            mVariableCreated.Text.Value = QDgGlobal.TextPool("ZUR", "New Variable")
            ' The name is generated through the application data before the variable is added to
            ' the list.
            mVariableCreated.Name.Generate(ApplicationData)
            mVariableCharacteristic.VariablesAdd(lInsertPos, mVariableCreated)
            ' Asks the next refresh to open the new variable for editing in the area type of the
            ' current context.
            mVariableCreated.EditOnNextRefresh = CurrentCommandContext.AreaType
            lRet = True
        End If

        Return lRet
    End Function

    ''' <summary>
    ''' Always visible and enabled. iForce is ignored and False is passed on.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, False)
    End Sub

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        If (QDgCapabilities.B4HanaMode() = BExSAPConnection.B4HanaModeValues.hanamode_none) Then
            mBackendCheck = False
            mCreateVarAuthtyCheck = 1
        End If
        ' Runs at most once per instance. Later calls reuse the stored mCreateVarAuthtyCheck.
        If mBackendCheck = True Then
            CommunicationFactory.RZX0.rszxComponentAuthtyCheck("", "", "", "", QDgEnum.ToAbap(QDeElementType.Variable), "01", mCreateVarAuthtyCheck)
            mBackendCheck = False
        End If
        If (mCreateVarAuthtyCheck = 0) Then
            MyBase.UpdateVisibleState(iCommandContext)
        Else
            Enabled = False
        End If
    End Sub

#End Region

End Class

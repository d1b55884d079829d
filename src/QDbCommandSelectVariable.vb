' Runs the inherited selector with only variables offered, not values, so the user can pick a
' variable for the characteristic held in pCharacteristic. SetContext sets up the selector before
' it is shown. SetValues adds the current SelectedVariable as an entry flagged as a variable
' characteristic, and GetValues turns the entry carrying that flag back into a QDbVariable.
' ExecuteCommand adds nothing to the base run.
Option Strict Off
Option Explicit On

Imports com.sap.bi.et.selector.api

''' <summary>
''' Summary of QDbCommandSelectVariable.
''' </summary>
Friend Class QDbCommandSelectVariable

    Inherits QDbCommandSelectorBase

    ''' <summary>
    ''' Written by GetValues and read by SetValues, so it carries the choice between two selector
    ''' runs; Nothing means no variable.
    ''' </summary>
    Public Property SelectedVariable As QDbVariable

    Private mVariableType As QDeVariableType

    ''' <summary>
    ''' Defaults to True and is passed unchanged to the selector's variable maintenance option in
    ''' SetContext.
    ''' </summary>
    Private mAllowVariableMaintenance As Boolean = True

    Protected Overrides Sub Init()

        Init("SelectVariable", QDgConstants.IconId.Edit, "ZVI", "Select variable...")

    End Sub


    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)

        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False

    End Sub

    Sub New(ByVal iApplicationData As QDbApplicationData)

        MyBase.New(iApplicationData)

    End Sub

    Sub New(ByVal iCommand As QDbCommandBase)

        MyBase.New(iCommand)

    End Sub

    Public Property VariableType() As QDeVariableType
        Get
            Return mVariableType
        End Get
        Set(ByVal Value As QDeVariableType)
            mVariableType = Value
        End Set
    End Property

    Public Property AllowVariableMaintenance() As Boolean
        Get
            Return mAllowVariableMaintenance
        End Get
        Set(ByVal value As Boolean)
            mAllowVariableMaintenance = value
        End Set
    End Property

    'Handle one selected variable
    Protected Overrides Function ExecuteCommand() As Boolean

        Return MyBase.ExecuteCommand()

    End Function

    Protected Overrides Sub SetContext(ByVal iContext As ISelContext)

        ' Restricts the selector to variables; both flags are set before the base context setup
        ' runs.
        WithValues = False
        WithVariables = True
        MyBase.SetContext(iContext)
        ' Set after the base call, so this metadata provider replaces any value source the base
        ' may have assigned.
        iContext.ValueSource = New QDbSelectorMetaDataProvider
        iContext.SelectionObject.VariableType = QDgEnum.ToSELTVariableType(mVariableType)
        iContext.SelectionObject.AllowHistory = False
        iContext.SelectionObject.HierMultiplicity = SELTMultiplicity.Unknown
        iContext.SelectionObject.AllowSettings = False
        iContext.SelectionObject.AllowVariableMaintenance = mAllowVariableMaintenance
        iContext.SelectorType = SELTSelectorType.Char

    End Sub


    'If a variable is selected, set variable uid as model object value for that characteristic
    Protected Overrides Sub SetValues(ByVal iValues As ISelFullSelectedValues)

        MyBase.SetValues(iValues)
        ' When no variable is selected, only the entries added by the base are passed on.
        If Not SelectedVariable Is Nothing Then
            Dim lSelValue As ISelFullSelectedValue = iValues.CreateSelectedValue
            lSelValue.InfoObjectName = pCharacteristic.Name.Value
            lSelValue.ValueSign = QDgEnum.ToAbap(QDeSign.Include)
            lSelValue.ValueOperator = QDgEnum.ToAbap(QDeOpt.Equal)
            ' The variable is identified by its Uid in the low integer field; the text is for
            ' display.
            lSelValue.ValueLowInt = SelectedVariable.Uid
            lSelValue.ValueLowText = CType(SelectedVariable, QDbSelection).Text.Value
            ' This flag is the marker GetValues looks for when reading the selection back.
            lSelValue.LowFlag = SELTLowHighFlag.VariableCharacteristic
            iValues.Add(lSelValue)
        End If

    End Sub

    Protected Overrides Sub GetValues(ByVal iValues As ISelFullSelectedValues)

        MyBase.GetValues(iValues)
        ' Cleared first, so the result is Nothing if no entry carries the variable flag.
        SelectedVariable = Nothing

        If Not iValues Is Nothing Then
            Dim lForEnum As System.Collections.IEnumerator
            Try
                lForEnum = CType(iValues, System.Collections.IEnumerable).GetEnumerator
                Do While lForEnum.MoveNext
                    Dim lSelValue As ISelFullSelectedValue = CType(lForEnum.Current, ISelFullSelectedValue)

                    ' If several entries carry the flag, the last one wins.
                    If lSelValue.LowFlag = SELTLowHighFlag.VariableCharacteristic Then
                        SelectedVariable = QDbVariable.GetVariableFromUid(lSelValue.ValueLowInt, "0")
                    End If
                Loop
            Finally
                If TypeOf lForEnum Is IDisposable Then
                    TryCast(lForEnum, IDisposable).Dispose()
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Always passes True for both visibility arguments, so neither the context nor the selection
    ''' hides this command.
    ''' </summary>
    Public Overrides Overloads Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)

        SetVisibility(True, True, iForce)

    End Sub

    ''' <summary>
    ''' Ignores the given context and uses the overload without a force flag.
    ''' </summary>
    Public Overrides Overloads Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        UpdateVisibleState()

    End Sub

End Class

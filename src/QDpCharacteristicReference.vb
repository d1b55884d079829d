' Stores, as a name string, the characteristic a variable refers to, and keeps the owning
' variable's Characteristic in step with it. ValueInitial proposes a starting name from the owning
' variable. ValuesAllowed builds the choice list from the characteristic metadata according to the
' variable's type and processing type. The pValue setter resolves a newly chosen name to an info
' object and assigns it to the variable. An owner that is not a QDbVariable gets an empty initial
' value and an empty choice list.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated
Imports System.Collections.Generic

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpCharacteristicReference
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Query property for characteristic reference.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpCharacteristicReference

    Inherits QDpString

    Private Const cPropertyName As String = "CharacteristicReference"
    Public Const Nil As String = ""
    ''' <summary>
    ''' Only stored and returned through CharacteristicNotInInfoProvider; no other member of this
    ''' class reads it.
    ''' </summary>
    Private mCharacteristicNotInInfoProvider As QDbCharacteristic = Nothing

    ''' <summary>
    ''' Starts True, but both constructors run Init, which sets it to False, so IsInitial reads
    ''' False once an instance is built.
    ''' </summary>
    Private mIsInitial As Boolean = True

    Public ReadOnly Property IsInitial() As Boolean
        Get
            Return mIsInitial
        End Get
    End Property
#Region "Construction"

    Private Sub Init()
        pValuesAllowedRestricted = True
        mIsInitial = False
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)

        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

        Init()
    End Sub

#End Region

#Region "Read Operations"

    Protected Overrides Function ValueInitial() As String
        Dim iReturn As String = ""
        Dim iVariable As QDbVariable = Nothing

        Dim characteristic As QDcValue = Nothing

        If TypeOf pOwner Is QDbVariable Then
            iVariable = pOwner
            If Not iVariable Is Nothing Then
                ' The type codes follow the labels in ValuesAllowed. A formula ("4") or customer
                ' exit ("3") variable with processing type "1" gets the first characteristic in
                ' the full metadata list. Every other variable gets its own characteristic's name,
                ' or "" when it has none.
                If iVariable.ProcessingType.Value = "1" AndAlso (iVariable.VariableType.Value = "4" OrElse iVariable.VariableType.Value = "3") Then

                    characteristic = QDmMetaBase.MetaCharacteristic(QDeInfoObjectFilter.All)
                    If Not characteristic Is Nothing AndAlso characteristic.Count > 0 Then
                        iReturn = characteristic(0).Name
                    End If
                Else
                    If iVariable.Characteristic IsNot Nothing Then
                        iReturn = iVariable.Characteristic.Name.Value
                    End If
                End If
            End If
        End If
        ' Only the first name is kept as a string, so the collection fetched for the formula and
        ' customer exit case is emptied before returning.
        If characteristic IsNot Nothing Then
            characteristic.Clear()
        End If
        Return iReturn
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Return the allowed values
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function ValuesAllowed() As QDcValue

        Dim mTemp As QDmCharacteristic = QDmMetaBase.MetaCharacteristic
        Dim iReturn As New QDcValue(mTemp, QDgGlobal.DisplayClassAndMethod)
        Dim mVariable As QDbVariable = Nothing
        Dim mCharacteristic As QDbCharacteristic = Nothing

        ' Loads the metadata values so that the Contains and Item lookups below see the full list.
        mTemp.GetValues(False)

        If TypeOf pOwner Is QDbVariable Then
            mVariable = pOwner

            Select Case mVariable.VariableType.Value
                Case "1" 'Replacement path variable
                    ' A new variable still uses the characteristic it was created with, while an
                    ' existing one uses its current characteristic. The characteristic is offered,
                    ' and so is its base characteristic when it is not a base characteristic
                    ' itself, each only if the metadata holds its name.
                    If mVariable.IsNew Then
                        mCharacteristic = mVariable.OriginalCharacteristic
                    Else
                        mCharacteristic = mVariable.Characteristic
                    End If
                    If mTemp.Values.Contains(mCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.Name.Value), True)
                    End If
                    If mCharacteristic.IsBaseCharacteristic = False AndAlso mTemp.Values.Contains(mCharacteristic.BaseCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.BaseCharacteristic.Name.Value), True)
                    End If
                Case "4" 'Formula variable
                    If mVariable.ProcessingType.Value = "1" Then ' formula with replacement path
                        ' With replacement-path processing any characteristic may be chosen, so
                        ' the whole unfiltered list is added.
                        iReturn.AddRange(mTemp(QDeInfoObjectFilter.All), True)
                    Else
                        ' Without replacement-path processing, the variable's characteristic and
                        ' its base characteristic are added by name, without the Contains check
                        ' used for the other types.
                        iReturn.Add(mTemp.Values.Item(mVariable.Characteristic.Name.Value), True)
                        If mVariable.Characteristic.IsBaseCharacteristic = False Then
                            iReturn.Add(mTemp.Values.Item(mVariable.Characteristic.BaseCharacteristic.Name.Value), True)
                        End If
                    End If
                Case "3" 'Customer exit variable with replacement path
                    If mVariable.ProcessingType.Value = "1" Then
                        iReturn.AddRange(mTemp(QDeInfoObjectFilter.All), True)
                    Else
                        ' Pauses an attached debugger when the variable's characteristic name has
                        ' no metadata entry; without a debugger, execution goes on to the same
                        ' lookup.
                        If System.Diagnostics.Debugger.IsAttached AndAlso mTemp.Values(mVariable.Characteristic.Name.Value) Is Nothing Then
                            System.Diagnostics.Debugger.Break()
                        End If
                        iReturn.Add(mTemp.Values.Item(mVariable.Characteristic.Name.Value), True)
                        If mVariable.Characteristic.IsBaseCharacteristic = False Then
                            iReturn.Add(mTemp.Values.Item(mVariable.Characteristic.BaseCharacteristic.Name.Value), True)
                        End If
                    End If

                ' Input ready and default variables use the same selection as replacement path
                ' variables.
                Case "5" 'Input ready variable
                    If mVariable.IsNew Then
                        mCharacteristic = mVariable.OriginalCharacteristic
                    Else
                        mCharacteristic = mVariable.Characteristic
                    End If
                    If mTemp.Values.Contains(mCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.Name.Value), True)
                    End If
                    If mCharacteristic.IsBaseCharacteristic = False AndAlso mTemp.Values.Contains(mCharacteristic.BaseCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.BaseCharacteristic.Name.Value), True)
                    End If

                Case "2" 'Default
                    If mVariable.IsNew Then
                        mCharacteristic = mVariable.OriginalCharacteristic
                    Else
                        mCharacteristic = mVariable.Characteristic
                    End If
                    If mTemp.Values.Contains(mCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.Name.Value), True)
                    End If
                    If mCharacteristic.IsBaseCharacteristic = False AndAlso mTemp.Values.Contains(mCharacteristic.BaseCharacteristic.Name.Value) = True Then
                        iReturn.Add(mTemp.Values.Item(mCharacteristic.BaseCharacteristic.Name.Value), True)
                    End If

            End Select

            ' Runs for every variable type, including codes outside "1" to "5" that no Case
            ' handles. If the current characteristic is still absent from the list and is neither
            ' a formula nor a text, a metadata value is created from its name and plain resolved
            ' text and then added. Example: a type "2" variable whose characteristic changed after
            ' creation lists the original characteristic from the Case, and the current one is
            ' added here.
            If iReturn.Contains(mVariable.Characteristic.Name.Value) = False AndAlso Not TypeOf mVariable.Characteristic Is QDmFormula AndAlso Not TypeOf mVariable.Characteristic Is QDmText Then
                'The characteristic must be created if not already available. The formulas are not created here, only real infoobjects
                mTemp.CreateValue(mVariable.Characteristic.Name.Value, mVariable.Characteristic.Text.ValueResolvedPlain)
                iReturn.Add(mTemp.Values.Item(mVariable.Characteristic.Name.Value), True)
            End If
        End If

        Return iReturn

    End Function

    ''' <summary>
    ''' Plain accessor for the stored characteristic; setting it has no other effect in this class.
    ''' </summary>
    Public Property CharacteristicNotInInfoProvider() As QDbCharacteristic
        Get
            Return mCharacteristicNotInInfoProvider
        End Get
        Set(Value As QDbCharacteristic)
            mCharacteristicNotInInfoProvider = Value
        End Set
    End Property

    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(value As Object)
            ' Identity, not string equality, decides whether the value is new. A Nothing value
            ' skips the lookup but is still passed on to the base.
            If Not value Is Nothing Then
                If value IsNot MyBase.pValue Then
                    Dim v As QDbVariable = Nothing
                    Dim c As QDbCharacteristic = Nothing

                    If TypeOf pOwner Is QDbVariable Then
                        v = pOwner
                        ' The new value's string form is looked up as an info object. When it is
                        ' found, the owning variable's Characteristic is switched before the base
                        ' value is stored. When it is not found, the variable keeps its old
                        ' characteristic, while the name is still stored.
                        c = QDgGlobal.InfoObjects(value.ToString())
                        If Not c Is Nothing Then
                            v.Characteristic = c
                        End If
                    End If
                End If
            End If

            MyBase.pValue = value
        End Set
    End Property
#End Region 'Write operations

End Class

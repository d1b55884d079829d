''' <summary>
''' Class sort type
''' </summary>
Friend Class QDpSortType
    Inherits QDpEnumeratorBase


#Region "member variables"

    Public Const Nil As String = ""
    Public Const Key As String = "K"
    Public Const Text As String = "T"
    Public Const AsSelected As String = "S"
    Public Const KeyFigure As String = "W"
    Private Const cPropertyName As String = "SortType"


#Region "Private variables"
    ''' <summary>
    ''' Set by the second constructor. The third one clears it explicitly.
    ''' </summary>
    Private mSortObject As QDpSortObject = Nothing
#End Region

#End Region

#Region "Init"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaSortType

        pDisplayText = QDgGlobal.TextPool("343", "Sort by")
    End Sub

#End Region

#Region "constructor"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iSortObject As QDpSortObject)
        MyBase.New(iOwner, cPropertyName)

        mSortObject = iSortObject
    End Sub


    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

        mSortObject = Nothing
    End Sub

#End Region

#Region "values"

    ''' <summary>
    ''' Same masking as the sort direction: reads return Nil while the linked sort object is Nil or
    ''' AS_IN_QUERY, but writes are always stored.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            If Not mSortObject Is Nothing AndAlso _
                (mSortObject.Value = QDpSortObject.Nil OrElse _
                mSortObject.Value = QDpSortObject.AsInQuery) Then
                Return (QDpSortType.Nil)
            Else
                Return MyBase.pValue
            End If
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps between the stored form and the external code. An empty stored value reads as
    ''' AsSelected ("S"), and setting "S" stores the empty string. Round trip: set "S", the base
    ''' holds "", and the getter returns "S". Other codes pass through unchanged.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            If MyBase.AbapValue = QDpSortType.Nil Then
                Return QDpSortType.AsSelected
            Else
                Return MyBase.AbapValue
            End If
        End Get
        Set(ByVal Value As String)
            If Value = QDpSortType.AsSelected Then
                MyBase.AbapValue = QDpSortType.Nil
            Else
                MyBase.AbapValue = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Key is always offered. Text is added only for a drilldown whose sort object names either the
    ''' characteristic itself or one of its attributes, and only if that object has short, medium or
    ''' long text. KeyFigure and AsSelected are never added by this method.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aValues As New QDcValue(pCharacteristic, QDgGlobal.DisplayClassAndMethod)

        Dim aDrilldown As QDbDrilldown = Nothing
        Dim aCharacteristic As QDbCharacteristic = Nothing
        Dim aAttribute As QDbAttributeMeta = Nothing

        ' Loads the meta values so the lookups by key below can find them.
        pCharacteristic.GetValues(False) 'Init Meta
        aValues.Add(pCharacteristic.Values(QDpSortType.Key), False)

        If TypeOf pOwner Is QDbDrilldown Then 'this is not the sort type of the restriction !
            aDrilldown = DirectCast(pOwner, QDbDrilldown)

            If Not aDrilldown Is Nothing Then
                aCharacteristic = aDrilldown.Characteristic
                If Not aCharacteristic Is Nothing Then

                    ' A sort object equal to the characteristic's name means sorting by the
                    ' characteristic itself. Any other value is treated as an attribute name.
                    If aCharacteristic.Name.Value = aDrilldown.SortObject.Value Then
                        If aCharacteristic.ShortTextExist OrElse aCharacteristic.MediumTextExist OrElse aCharacteristic.LongTextExist Then
                            aValues.Add(pCharacteristic.Values(QDpSortType.Text), False)
                        End If
                    Else
                        If (aCharacteristic.AttributesExist) Then
                            ' Looks up the attribute by the sort object value. When nothing is
                            ' found, the list stays at Key only.
                            aAttribute = aCharacteristic.Attributes(aDrilldown.SortObject.Value)

                            If Not aAttribute Is Nothing Then
                                If aAttribute.ShortTextExist OrElse aAttribute.MediumTextExist OrElse aAttribute.LongTextExist Then
                                    aValues.Add(pCharacteristic.Values(QDpSortType.Text), False)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return aValues
    End Function
#End Region

#Region "checks"

    ''' <summary>
    ''' Checks run only for drilldown owners.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function
#End Region
End Class

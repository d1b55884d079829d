' Holds the exception type as a one-character code, "1" for status and "2" for trend, and maps an
' incoming "0" on AbapValue to the empty value. Init binds the exception type metadata and caption
' with an unrestricted value list.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpExceptionType
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Exception property operator 
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpExceptionType

Inherits QDpEnumeratorBase

Private Const cPropertyName As String = "ExceptionType"
Public Const Nil As String = ""

    Public Const Trend As String = "2"
    Public Const Status As String = "1"

#Region "Construction"

Protected Overloads Overrides Sub Init()
        pValuesAllowedRestricted = False
pCharacteristic = QDmMetaBase.MetaExceptionType
pDisplayText = QDgGlobal.TextPool("503", "Type of exception") '"Ausnahmetyp""Type of exception"
End Sub

Public Sub New(ByVal iOwner As IQDNamedObject)
MyBase.New(iOwner, cPropertyName)
End Sub

Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
MyBase.New(iOwner, iPropertyName)
End Sub

#End Region

#Region "Read Operations"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Value in Version 4.0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(Value As String)
            ' "0" is turned into the empty value through Value, and the setter returns without
            ' reaching the base AbapValue setter. Every other string, for example "1" or "2", goes
            ' to the base unchanged. The getter only passes through to the base.
            If Value = "0" Then
                MyBase.Value = ""
                Return
            End If

            MyBase.AbapValue = Value
        End Set
    End Property

#End Region 'Read Operations

End Class

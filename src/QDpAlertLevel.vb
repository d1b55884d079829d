' Exposes the alert level of an exception as a two-character code and turns the stored code into a
' display label. Init binds the alert-level metadata and the caption, and Text maps the current
' Value to a text-pool entry. The nine codes run from "01" to "09" in three bands of three: good,
' critical and bad.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpAlertLevel
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Exception property AlertLevel
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpAlertLevel

    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "AlertLevel"
    Public Const Nil As String = ""

    ''' <summary>
    ''' Text compares these as exact strings, so "1" or " 01" never match "01" and give an empty
    ''' label.
    ''' </summary>
    Public Const Good1 As String = "01"
    Public Const Good2 As String = "02"
    Public Const Good3 As String = "03"
    Public Const Critical1 As String = "04"
    Public Const Critical2 As String = "05"
    Public Const Critical3 As String = "06"
    Public Const Bad1 As String = "07"
    Public Const Bad2 As String = "08"
    Public Const Bad3 As String = "09"

#Region "Construction"

    ''' <summary>
    ''' Leaves the value list unrestricted and binds the metadata characteristic and caption that
    ''' the enumerator base works with.
    ''' </summary>
    Protected Overloads Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaAlertLevel
        pDisplayText = QDgGlobal.TextPool("504", "Alert level") '"Alarmstufe""Alert level"
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region

#Region "Read Operations"


    ''' <summary>
    ''' Returns "" for Nil or for any code outside "01" to "09". The text keys do not follow code
    ''' order: critical codes "04" to "06" use keys 486 to 488, while bad codes "07" to "09" use 483
    ''' to 485. A new level therefore needs its key checked rather than taking the next number.
    ''' </summary>
    Public Function Text() As String
        Dim iReturn As String = ""

        Select Case Value
            Case Good1
                iReturn = QDgGlobal.TextPool("480", "Good 1") '"Gut 1""Good 1"
            Case Good2
                iReturn = QDgGlobal.TextPool("481", "Good 2") '"Gut 2""Good 2"
            Case Good3
                iReturn = QDgGlobal.TextPool("482", "Good 3") '"Gut 3""Good 3"
            Case Critical1
                iReturn = QDgGlobal.TextPool("486", "Critical 1") '"Kritisch 1""Critical 1"
            Case Critical2
                iReturn = QDgGlobal.TextPool("487", "Critical 2") '"Kritisch 2""Critic 2"
            Case Critical3
                iReturn = QDgGlobal.TextPool("488", "Critical 3") '"Kritisch 3""Critical 3"
            Case Bad1
                iReturn = QDgGlobal.TextPool("483", "Bad 1") '"schlecht 1""Bad 1"
            Case Bad2
                iReturn = QDgGlobal.TextPool("484", "Bad 2") '"schlecht 2""Bad 2"
            Case Bad3
                iReturn = QDgGlobal.TextPool("485", "Bad 3") '"schlecht 3""Bad 3"
        End Select

        Return iReturn
    End Function
#End Region 'Read Operations

End Class

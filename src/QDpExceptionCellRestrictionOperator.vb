' Holds the operator of an exception cell restriction as a two-letter code and turns it into a
' display label. Init binds the cell-restriction operator metadata, an unrestricted value list and
' the caption, and Text maps the stored Value to a text-pool entry.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpCellRestrictionOperator
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' exception cell operator
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpExceptionCellRestrictionOperator

    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "ExceptionCellRestrictionOperator"
    Public Const Nil As String = ""

    ''' <summary>
    ''' Text recognizes five codes; any other value, including Nil, yields an empty label.
    ''' </summary>
    Public Const Everything As String = "AL"
    Public Const TotalsOnly As String = "AG"
    Public Const EverythingExceptTotals As String = "NA"
    Public Const FixedValue As String = "EQ"
    Public Const Level As String = "HL"

#Region "Construction"

    ''' <summary>
    ''' Sets the flag, metadata and caption used by the enumerator base; this class does not
    ''' override ValuesAllowed.
    ''' </summary>
    Protected Overloads Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaCellRestrictionOperator
        pDisplayText = QDgGlobal.TextPool("502", "Operator") '"Operator""Operator"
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
    ''' The text keys run from 512 to 516 in this order: everything, totals only, everything except
    ''' totals, fixed value, level. The Case order here differs from that key order.
    ''' </summary>
    Public Function Text() As String
        Dim iReturn As String = ""

        Select Case Value
            Case Everything
                iReturn = QDgGlobal.TextPool("512", "Everything") 'Alles
            Case EverythingExceptTotals
                iReturn = QDgGlobal.TextPool("514", "Everything except totals") 'Alles ohne Ergebnisse
            Case TotalsOnly
                iReturn = QDgGlobal.TextPool("513", "Totals only") 'Nur Ergebnisse
            Case FixedValue
                iReturn = QDgGlobal.TextPool("515", "Fixed value") 'Fester Wert
            Case Level
                iReturn = QDgGlobal.TextPool("516", "Level") 'Hierarchiestufe
        End Select

        Return iReturn
    End Function

#End Region 'Read Operations

End Class

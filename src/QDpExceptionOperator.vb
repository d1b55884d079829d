' Holds the comparison operator of an exception as a two-letter code and limits the choices to
' eight comparison operators. Init binds the operator metadata with a restricted value list, and
' ValuesAllowed loads that metadata and picks the eight entries by code. The ranking codes
' declared alongside are never added to that list.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpExceptionOperator
''' 
''' -----------------------------------------------------------------------------
   ''' <summary>
   ''' Exception property operator 
   ''' </summary>
   ''' <remarks>
   ''' </remarks>
   ''' -----------------------------------------------------------------------------
Friend Class QDpExceptionOperator

	Inherits QDpEnumeratorBase

	Private Const cPropertyName As String = "ExceptionOperator"
	Public Const Nil As String = ""

       ''' <summary>
       ''' Comparison codes, each of which ValuesAllowed offers.
       ''' </summary>
       Public Const EqualTo As String = "EQ"
	Public Const NotEqualTo As String = "NE"
	Public Const Less As String = "LT"
	Public Const Greater As String = "GT"
       Public Const LessEqual As String = "LE"
       Public Const GreaterEqual As String = "GE"
	Public Const Between As String = "BT"
	Public Const NotBetween As String = "NB"

	''' <summary>
	''' Ranking codes; they are declared here but left out of the list ValuesAllowed builds, so they
	''' are not offered as choices for this property.
	''' </summary>
	Public Const TopN As String = "TC"
	Public Const BottomN As String = "BC"
	Public Const TopPercent As String = "TP"
	Public Const BottomPercent As String = "BP"
	Public Const TopSum As String = "TS"
	Public Const BottomSum As String = "BS"

#Region "Construction"

	Protected Overloads Overrides Sub Init()
		' Marks the value list as restricted, matching the ValuesAllowed override below, which
		' returns a subset of the operator metadata.
		pValuesAllowedRestricted = True
		pCharacteristic = QDmMetaBase.MetaOperator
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

       ''' -----------------------------------------------------------------------------
       ''' <summary>
       ''' Return the allowed values
       ''' </summary>
       ''' <returns></returns>
       ''' <remarks>
       ''' </remarks>
       ''' -----------------------------------------------------------------------------
       Public Overrides Function ValuesAllowed() As QDcValue

           Dim mTemp As QDmOperator = QDmMetaBase.MetaOperator
           Dim iReturn As New QDcValue(mTemp, QDgGlobal.DisplayClassAndMethod)

           ' Values must be loaded before the Item lookups by code.
           mTemp.GetValues(False)

           ' Added in a fixed sequence: equal, not equal, greater, greater or equal, less, less or
           ' equal, between, not between. This sequence differs from the order in which the
           ' constants are declared.
           iReturn.Add(mTemp.Values.Item(EqualTo), False)
           iReturn.Add(mTemp.Values.Item(NotEqualTo), False)
           iReturn.Add(mTemp.Values.Item(Greater), False)
           iReturn.Add(mTemp.Values.Item(GreaterEqual), False)
           iReturn.Add(mTemp.Values.Item(Less), False)
           iReturn.Add(mTemp.Values.Item(LessEqual), False)
           iReturn.Add(mTemp.Values.Item(Between), False)
           iReturn.Add(mTemp.Values.Item(NotBetween), False)

           Return iReturn
       End Function

#End Region

End Class

' Stands in for the back-end library's table base and its table files: a table is a list of rows
' that sorts by a field; TableXml reads and writes a set of tables in the store's plain XML format:
'   <Tables>
'     <RSZ_X_ELTDIR>
'       <Row ELTUID="..." DEFTP="REP" TXTLG="Sales overview" />
'     </RSZ_X_ELTDIR>
'   </Tables>
' One element per table, named after its row type; one Row per row, one attribute per field that is
' neither empty nor at its initial value.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports com.sap.bi.et.Communication.RZX0

Namespace com.sap.bi.et.Communication

  ''' <summary>A table of rows of type T.</summary>
  Public Class RowTable(Of T)
    Inherits List(Of T)

    ''' <summary>
    ''' Sorts stably by iField, ascending for "A", else descending. Two values that are both
    ''' integers compare as numbers, others as text.
    ''' </summary>
    Public Sub SortBy(ByVal iField As String, ByVal iDirection As String)
      Dim lField As FieldInfo = GetType(T).GetField(iField)
      Dim lSign As Integer = If(iDirection = "A", 1, -1)
      Dim lIndexed As New List(Of KeyValuePair(Of Integer, T))
      For i As Integer = 0 To Count - 1
        lIndexed.Add(New KeyValuePair(Of Integer, T)(i, Me(i)))
      Next
      lIndexed.Sort(Function(a, b)
                      Dim lResult As Integer = CompareValues(CStr(lField.GetValue(a.Value)), CStr(lField.GetValue(b.Value))) * lSign
                      If lResult = 0 Then lResult = a.Key.CompareTo(b.Key)
                      Return lResult
                    End Function)
      Clear()
      For Each lPair As KeyValuePair(Of Integer, T) In lIndexed
        Add(lPair.Value)
      Next
    End Sub

    Private Shared Function CompareValues(ByVal iA As String, ByVal iB As String) As Integer
      Dim lA, lB As Long
      If Long.TryParse(iA, lA) AndAlso Long.TryParse(iB, lB) Then Return lA.CompareTo(lB)
      Return String.CompareOrdinal(iA, iB)
    End Function

  End Class

  ''' <summary>Reads and writes tables, rows and fields by the names of their types and fields.</summary>
  Friend Module TableXml

    ''' <summary>The row's String fields in declaration order.</summary>
    Friend Function Fields(ByVal iRowType As Type) As FieldInfo()
      Dim lFields As FieldInfo() = iRowType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
      Array.Sort(lFields, Function(a, b) a.MetadataToken.CompareTo(b.MetadataToken))
      Return lFields
    End Function

    Friend Function RowType(ByVal iTable As IList) As Type
      Dim lType As Type = iTable.GetType()
      Do While lType IsNot Nothing
        If lType.IsGenericType AndAlso lType.GetGenericTypeDefinition() Is GetType(RowTable(Of )) Then
          Return lType.GetGenericArguments()(0)
        End If
        lType = lType.BaseType
      Loop
      Return Nothing
    End Function

    ''' <summary>A new empty table for the row type called iName, or Nothing if there is none.</summary>
    Friend Function NewTable(ByVal iName As String) As IList
      Dim lType As Type = GetType(TableXml).Assembly.GetType("com.sap.bi.et.Communication.RZX0." & iName & "Table")
      If lType Is Nothing Then Return Nothing
      Return CType(Activator.CreateInstance(lType), IList)
    End Function

    Friend Function CopyRow(ByVal iRow As Object, ByVal iMap As IDictionary(Of String, String)) As Object
      Dim lCopy As Object = Activator.CreateInstance(iRow.GetType())
      For Each lField As FieldInfo In Fields(iRow.GetType())
        Dim lValue As String = CStr(lField.GetValue(iRow))
        If lValue IsNot Nothing AndAlso iMap IsNot Nothing AndAlso iMap.ContainsKey(lValue) Then lValue = iMap(lValue)
        lField.SetValue(lCopy, lValue)
      Next
      Return lCopy
    End Function

    Friend Function Value(ByVal iRow As Object, ByVal iField As String) As String
      Dim lField As FieldInfo = iRow.GetType().GetField(iField)
      If lField Is Nothing Then Return ""
      Return CStr(lField.GetValue(iRow))
    End Function

    ''' <summary>Reads a table file; every element naming a row type becomes a table.</summary>
    Friend Function Read(ByVal iFile As String) As Dictionary(Of String, IList)
      Dim lResult As New Dictionary(Of String, IList)
      For Each lTableElement As XElement In XDocument.Load(iFile).Root.Elements()
        Dim lTable As IList = NewTable(lTableElement.Name.LocalName)
        If lTable Is Nothing Then Continue For
        Dim lType As Type = RowType(lTable)
        For Each lRowElement As XElement In lTableElement.Elements("Row")
          Dim lRow As Object = Activator.CreateInstance(lType)
          For Each lAttribute As XAttribute In lRowElement.Attributes()
            Dim lField As FieldInfo = lType.GetField(lAttribute.Name.LocalName)
            If lField IsNot Nothing Then lField.SetValue(lRow, lAttribute.Value)
          Next
          lTable.Add(lRow)
        Next
        lResult(lTableElement.Name.LocalName) = lTable
      Next
      Return lResult
    End Function

    ''' <summary>The root attribute iName of a table file ("" if absent).</summary>
    Friend Function RootAttribute(ByVal iFile As String, ByVal iName As String) As String
      Dim lAttribute As XAttribute = XDocument.Load(iFile).Root.Attribute(iName)
      Return If(lAttribute Is Nothing, "", lAttribute.Value)
    End Function

    ''' <summary>The fields with the keys (uids) first, for a reader of the files.</summary>
    Private Function WriteOrder(ByVal iRowType As Type) As List(Of FieldInfo)
      Dim lKeys As String() = {"COMPUID", "ELTUID", "SELTUID", "TELTUID", "VARUNIID"}
      Dim lResult As New List(Of FieldInfo)(Fields(iRowType))
      lResult.Sort(Function(a, b)
                     Dim lA As Integer = Array.IndexOf(lKeys, a.Name), lB As Integer = Array.IndexOf(lKeys, b.Name)
                     If lA < 0 Then lA = lKeys.Length
                     If lB < 0 Then lB = lKeys.Length
                     If lA <> lB Then Return lA.CompareTo(lB)
                     Return a.MetadataToken.CompareTo(b.MetadataToken)
                   End Function)
      Return lResult
    End Function

    Friend Sub Write(ByVal iFile As String, ByVal iTables As IEnumerable(Of IList))
      Dim lRoot As New XElement("Tables")
      For Each lTable As IList In iTables
        Dim lType As Type = RowType(lTable)
        If lType Is Nothing Then Continue For
        Dim lTableElement As New XElement(lType.Name)
        Dim lInitial As Object = Activator.CreateInstance(lType)
        For Each lRow As Object In lTable
          Dim lRowElement As New XElement("Row")
          For Each lField As FieldInfo In WriteOrder(lType)
            Dim lValue As String = CStr(lField.GetValue(lRow))
            If lValue <> "" AndAlso lValue <> CStr(lField.GetValue(lInitial)) Then lRowElement.Add(New XAttribute(lField.Name, lValue))
          Next
          lTableElement.Add(lRowElement)
        Next
        lRoot.Add(lTableElement)
      Next
      Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(iFile)))
      lRoot.Save(iFile)
    End Sub

    ''' <summary>The tables of a table set whose keys are table names; the program's own keys are skipped.</summary>
    Friend Function QueryTables(ByVal iTables As Hashtable) As List(Of IList)
      Dim lResult As New List(Of IList)
      If iTables Is Nothing Then Return lResult
      For Each lEntry As DictionaryEntry In iTables
        If TypeOf lEntry.Key Is IRZX0.QueryTableName AndAlso TypeOf lEntry.Value Is IList AndAlso RowType(CType(lEntry.Value, IList)) IsNot Nothing Then
          lResult.Add(CType(lEntry.Value, IList))
        End If
      Next
      lResult.Sort(Function(a, b) String.CompareOrdinal(RowType(a).Name, RowType(b).Name))
      Return lResult
    End Function

  End Module

End Namespace

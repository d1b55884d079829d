''' <summary>
''' A fixed value list for "1ZERO_SUPPRESSION_USAGE": rows, columns, or both.
''' </summary>
Friend Class QDmZeroSuppressionUsage
 Inherits QDmMetaBase

 Private Const cInfoObjectName As String = "1ZERO_SUPPRESSION_USAGE"
 Protected Overrides ReadOnly Property InfoObjectName() As String
  Get
   Return cInfoObjectName
  End Get
 End Property

 Protected Sub New()
  MyBase.new(cInfoObjectName)
 End Sub

 Public Overloads Shared Function Create() As QDmZeroSuppressionUsage
  ' Reuses the instance registered under the name. Otherwise a new one is constructed, and the
  ' type is checked either way.
  Dim nDmZeroSuppressionUsage As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
  If nDmZeroSuppressionUsage Is Nothing Then nDmZeroSuppressionUsage = New QDmZeroSuppressionUsage
  QDbInfoObject.CreateTypeCheck(nDmZeroSuppressionUsage, GetType(QDmZeroSuppressionUsage))
  Return CType(nDmZeroSuppressionUsage, QDmZeroSuppressionUsage)
 End Function

 ''' <summary>
 ''' Values are created once, in code order. Values.Loaded stops them being created again.
 ''' </summary>
 Public Overrides Function LoadValues() As Boolean
  'wenn Values noch nicht geladen bzw. große Datenmenge und die Kosten für das Nachladen gering sind, dann muss LoadValues überschrieben aufgerufen
  'und der Objekteigener Code ausgeführt werden.
  If Not MyBase.LoadValues Then
   'InfoObject Code
   'Standardwerte hier dazu legen (diese sind im einfachsten Fall konstant und haben Text gleich Code).
   CreateValue("0", QDgGlobal.TextPool("057", "Rows"))              'eRows
   CreateValue("1", QDgGlobal.TextPool("056", "Columns"))           'eColumns
   CreateValue("2", QDgGlobal.TextPool("257", "Rows and Columns"))  'eRowsAndColumns
   Values.Loaded = True
  End If
  Return Values.Loaded
 End Function

 End Class

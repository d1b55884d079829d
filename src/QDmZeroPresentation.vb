''' <summary>
''' A fixed value list for "1ZERO_PRESENTATION" with codes "0" to "3".
''' </summary>
Friend Class QDmZeroPresentation
 Inherits QDmMetaBase

 Private Const cInfoObjectName As String = "1ZERO_PRESENTATION"
 Protected Overrides ReadOnly Property InfoObjectName() As String
  Get
   Return cInfoObjectName
  End Get
 End Property

 Protected Sub New()
  MyBase.new(cInfoObjectName)
 End Sub

 Public Overloads Shared Function Create() As QDmZeroPresentation
  ' Reuses the instance registered under the name. Otherwise a new one is constructed, and the
  ' type is checked either way.
  Dim nDmZeroPresentation As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
  If nDmZeroPresentation Is Nothing Then nDmZeroPresentation = New QDmZeroPresentation
  QDbInfoObject.CreateTypeCheck(nDmZeroPresentation, GetType(QDmZeroPresentation))
  Return CType(nDmZeroPresentation, QDmZeroPresentation)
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
   CreateValue("0", QDgGlobal.TextPool("262", "Zero with unit"))
   CreateValue("1", QDgGlobal.TextPool("263", "Zero without unit"))
   CreateValue("2", QDgGlobal.TextPool("264", "Zero as space"))
   CreateValue("3", QDgGlobal.TextPool("265", "Zero as string"))
   Values.Loaded = True
  End If
  Return Values.Loaded
 End Function

 End Class

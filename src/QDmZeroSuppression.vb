''' <summary>
''' A fixed value list for "1ZERO_SUPPRESSION" with codes "0" to "2".
''' </summary>
Friend Class QDmZeroSuppression
 Inherits QDmMetaBase

 Private Const cInfoObjectName As String = "1ZERO_SUPPRESSION"
 Protected Overrides ReadOnly Property InfoObjectName() As String
  Get
   Return cInfoObjectName
  End Get
 End Property

 Protected Sub New()
  MyBase.new(cInfoObjectName)
 End Sub

 Public Overloads Shared Function Create() As QDmZeroSuppression
  ' Reuses the instance registered under the name. Otherwise a new one is constructed, and the
  ' type is checked either way.
  Dim nDmZeroSuppression As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
  If nDmZeroSuppression Is Nothing Then nDmZeroSuppression = New QDmZeroSuppression
  QDbInfoObject.CreateTypeCheck(nDmZeroSuppression, GetType(QDmZeroSuppression))
  Return CType(nDmZeroSuppression, QDmZeroSuppression)
 End Function

 ''' <summary>
 ''' Values are created once. Values.Loaded stops them being created again.
 ''' </summary>
 Public Overrides Function LoadValues() As Boolean
  'wenn Values noch nicht geladen bzw. große Datenmenge und die Kosten für das Nachladen gering sind, dann muss LoadValues überschrieben aufgerufen
  'und der Objekteigener Code ausgeführt werden.
  If Not MyBase.LoadValues Then
   'InfoObject Code
   'Standardwerte hier dazu legen (diese sind im einfachsten Fall konstant und haben Text gleich Code).
   CreateValue("0", QDgGlobal.TextPool("254", "None"))             'eNone
   CreateValue("1", QDgGlobal.TextPool("255", "Active"))           'eActive
   CreateValue("2", QDgGlobal.TextPool("256", "Active (all values)"))
   Values.Loaded = True
  End If
  Return Values.Loaded
 End Function

 End Class

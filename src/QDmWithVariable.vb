''' <summary>
''' A fixed value list for "1WITH_VARIABLE".
''' </summary>
Friend Class QDmWithVariable
  Inherits QDmMetaBase

  Private Const cInfoObjectName As String = "1WITH_VARIABLE"
  Protected Overrides ReadOnly Property InfoObjectName() As String
    Get
      Return cInfoObjectName
    End Get
  End Property

  Protected Sub New()
    MyBase.new(cInfoObjectName)
  End Sub

  Public Overloads Shared Function Create() As QDmWithVariable
    ' Reuses the instance registered under the name in QDgGlobal.InfoObjects. Otherwise a new one
    ' is constructed.
    Dim nDmWithVariable As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
    If nDmWithVariable Is Nothing Then nDmWithVariable = New QDmWithVariable
    QDbInfoObject.CreateTypeCheck(nDmWithVariable, GetType(QDmWithVariable))
    Return CType(nDmWithVariable, QDmWithVariable)
  End Function

  ''' <summary>
  ''' Values are created only when the base has not loaded them. Values.Loaded then prevents
  ''' creating them again.
  ''' </summary>
  Public Overrides Function LoadValues() As Boolean
    'wenn Values noch nicht geladen bzw. große Datenmenge und die Kosten für das Nachladen gering sind, dann muss LoadValues überschrieben aufgerufen
    'und der Objekteigener Code ausgeführt werden.
    If Not MyBase.LoadValues Then
      'InfoObject Code
      'Standardwerte hier dazu legen (diese sind im einfachsten Fall konstant und haben Text gleich Code).
      CreateValue("", QDgGlobal.TextPool("621", "Standard (Setting from Member)"))                      'eLoadDefault
      CreateValue("5", QDgGlobal.TextPool("622", "Switchable via Default Variable"))                    'eLoadDefaultVariable
      If QDgCapabilities.IsStructureVariableStatic() Then
        ' Code "3" is offered only when structure variables are static.
        CreateValue("3", QDgGlobal.TextPool("623", "Switchable via Selected Variable"))                   'eLoadSelectedVariable
      End If
      Values.Loaded = True
    End If
    Return Values.Loaded
  End Function

End Class

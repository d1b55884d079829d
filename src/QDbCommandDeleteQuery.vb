' Deletes the currently loaded query by building a command context from it and running the
' inherited element delete. It then records in the load info whether the deleted query was the
' loaded one. Afterwards the query is reset, its access is released, and it is replaced by
' QDbQuery.Empty with a full redisplay. The parameterless UpdateVisibleState keeps the command
' visible and enables it only for a non-initial query with delete access in capability mode.
Option Explicit On
Option Strict On


'-------------------------------------------------------------------------------
Friend Class QDbCommandDeleteQuery
  Inherits QDbCommandDelete

  '================================================================================
  '= Managed Data
  '================================================================================

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================

  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Sub Init()
    Init("DeleteQuery", QDgConstants.IconId.DeleteQuery, "011", "Delete")
  End Sub

  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)
    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    pToolTip = QDgGlobal.TextPool("027", "Delete Query")
    pIsUndoable = False
    ' Overrides the True set by the base Delete Init, because this command acts on the whole query
    ' rather than on the selection.
    pIsContextDependent = False
  End Sub


  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  Protected Overrides Function ExecuteCommand() As Boolean


    Dim lQuery As QDbQuery
    Dim lLoadInfo As QDsLoadInfo
    Dim lIsSaveQuery As Boolean
    Dim lIsQueryActivated As Boolean


    lQuery = ApplicationData.Query
    lLoadInfo = ApplicationData.LoadInfo


    If Not lQuery Is Nothing AndAlso Not lQuery Is QDbQuery.Empty Then

      ' lIsSaveQuery becomes True when the load info's UID matches the query, else when its gen id
      ' matches, else when its non-empty name equals the query name. Example: an empty QueryUid
      ' with a matching QueryGenUniId gives True.
      If lLoadInfo.QueryUid = "" OrElse lLoadInfo.QueryUid <> lQuery.Uid Then
        If lLoadInfo.QueryGenUniId = "" OrElse lLoadInfo.QueryGenUniId <> lQuery.GenUniId Then
          If lLoadInfo.QueryName <> "" Then
            lIsSaveQuery = lLoadInfo.QueryName = lQuery.Name.Value
          Else
            lIsSaveQuery = False
          End If
        Else
          lIsSaveQuery = True 'do not pass the query because it is not loaded
        End If
      Else
        lIsSaveQuery = True 'do not pass the query because it is not loaded
      End If


      ' The current selection is cleared and the context built from the query is stored before the
      ' base delete runs. The base delete's confirmation and failure handling therefore decide
      ' lIsQueryActivated.
      DeselectCurrentView()
      pCustomCommandContext = CalculateContext(lQuery)
      lIsQueryActivated = MyBase.ExecuteCommand()

      If lIsQueryActivated Then

        'set deleted state to triger the start
        lLoadInfo.Deleted = lIsSaveQuery
        ApplicationData.LoadInfo = lLoadInfo

        ' The changed flag is cleared and access released before the query is swapped out, so
        ' nothing about the old query stays pending.
        lQuery.Changed(False) = False
        lQuery.ReleaseAccessLevel(QDeAccess.None)

        'replace the query by the empty query
        ApplicationData.Query = QDbQuery.Empty

        ApplicationData.SyncLoadInfoProvider("")

        ' The event is raised on the new empty query with AllChanged, so every view redraws.
        ApplicationData.Query.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)

      End If
    Else
      com.sap.bi.et.common.appl.Log.Debug.Fail(String.Concat(QDgGlobal.DisplayClassAndMethod, "- Delete called on empty query, this should not be possible"))
    End If

    Return lIsQueryActivated
  End Function

  Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)

    Dim lAllowed As Boolean

    If CurrentQuery Is Nothing Then
      SetVisibility(True, False, iForce)
    Else
      ' With no current query the command is visible but disabled. Otherwise it needs a
      ' non-initial query, at least Delete access, and capability mode.
      lAllowed = Not CurrentQuery.IsInitial AndAlso CurrentQuery.AccessAllowed >= QDeAccess.Delete
      If lAllowed Then
        lAllowed = CBool(QDgCapabilities.B4HanaMode())
      End If
      SetVisibility(True, lAllowed, iForce)
    End If

  End Sub

  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
    ' The context is ignored, and the non-forced overload decides the state.
    UpdateVisibleState(False)
  End Sub

End Class

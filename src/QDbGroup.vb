' Base for element groups that find or create a drilldown for a characteristic. The search covers
' the areas that use the group, then related groups. Per-instance flags stop a search from
' re-entering itself when groups reach each other again.
Option Strict On
Imports com.sap.bi.et.common

Friend MustInherit Class QDbGroup
  Inherits QDbElement

  '-------------------------------------------------------------------------
  Sub New()
    MyBase.New()
  End Sub

  '-------------------------------------------------------------------------
  Sub New(ByVal iUid As String)
    MyBase.New(iUid)
  End Sub

#Region "Drilldowns"
  Public Overridable Function FindDrilldownInArea(ByVal iCharacteristic As QDbCharacteristic, ByVal iType As QDeAreaType) As QDbDrilldown
    Dim eDrilldown As QDbDrilldown = Nothing

    ' A call arriving while this instance is already searching returns Nothing at once, which ends
    ' cycles through RelatedGroups. iType is passed on but not used to filter areas.
    If Not mFinDrilldownInUse Then
      mFinDrilldownInUse = True
      Dim eMyUsing As QDbElement
      For Each eMyUsing In [Using]
        If TypeOf eMyUsing Is QDbArea Then
          eDrilldown = CType(eMyUsing, QDbArea).FindDrilldown(iCharacteristic)
          If eDrilldown IsNot Nothing Then Exit For
        End If
      Next
      ' Related groups are searched only when no using area had a drilldown, and the first hit
      ' wins.
      If eDrilldown Is Nothing Then
        Dim eRelatedGroups As QDcElement = RelatedGroups()
        Dim eGroup As QDbGroup
        For Each eGroup In eRelatedGroups
          eDrilldown = eGroup.FindDrilldownInArea(iCharacteristic, iType)
          If eDrilldown IsNot Nothing Then Exit For
        Next
      End If
      mFinDrilldownInUse = False
    End If

    Return eDrilldown
  End Function
  Private mFinDrilldownInUse As Boolean

'-------------------------------------------------------------------------
Public Overridable Function CreateDrilldown(ByVal iCharacteristic As QDbCharacteristic, ByVal iType As QDeAreaType) As QDbDrilldown
  Dim eDrilldown As QDbDrilldown = Nothing
  If Not mCreateDrilldownInUse Then
    mCreateDrilldownInUse = True

    eDrilldown = FindDrilldownInArea(iCharacteristic, iType)
    If eDrilldown Is Nothing Then
      ' With no drilldown found, a new one is created; an existing one instead receives a
      ' selection line for iType.
      eDrilldown = New QDbDrilldown(iCharacteristic, iType)
    Else
      eDrilldown.CreateSelectionLine(iType, iCharacteristic)
    End If

    mCreateDrilldownInUse = False
  End If
  Return eDrilldown
End Function
Private mCreateDrilldownInUse As Boolean

Public Overridable Function RelatedGroups() As QDcElement
  ' By default there are no related groups, so the search covers only the areas that use the group
  ' directly.
  Return QDcElement.Empty
End Function

#End Region

End Class

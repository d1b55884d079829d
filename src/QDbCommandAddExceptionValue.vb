Imports com.sap.bi.et.common.appl

''' <summary>
''' QDbCommandAddExceptionValue: Add a value to all cells of the exception
''' </summary>
Friend Class QDbCommandAddExceptionValue
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("AddExceptionValue", -1, "464", "Transfer")
    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Assigned after MyBase.Init, so it overrides the base setting.
        pContextChangedForce = True
    End Sub

   ''' <summary>
   ''' Loops over all cells of the exception and calls cell.AddExceptionValue.
   ''' </summary>
   ''' <returns>Command is executed if the context holds views.</returns>
   ''' <remarks>
   ''' </remarks>
   Protected Overrides Function ExecuteCommand() As Boolean

      Dim lExecuted As Boolean = True

      ' Only a missing collection logs a debug failure and returns False. An empty collection
      ' returns True and changes nothing.
      If CurrentCommandContext.Views Is Nothing Then
         Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & " no views in commandcontext", "")
         lExecuted = False
      Else
         For Each lView As QDbViewNode In CurrentCommandContext.Views
            ' Every view must hold a QDbException; any other model object makes the cast throw.
            Dim lException As QDbException = CType(lView.ModelObject, QDbException)
            lException.AddExceptionValue()
            ' An exception shown in several views gets AddExceptionValue once per view.
            lException.Changed(False) = True
         Next
      End If
      Return lExecuted
   End Function

   Sub New(ByVal iApplicationData As QDbApplicationData)
      MyBase.New(iApplicationData)

   End Sub

   Sub New(ByVal iCommand As QDbCommandBase)
      MyBase.New(iCommand)

   End Sub

End Class

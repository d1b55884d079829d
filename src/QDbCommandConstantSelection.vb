' Lets the user switch the local constant-selection flag of the selection lines in the command
' context on or off. UpdateVisibleState reads the flag from every selected selection line and
' stores the combined result in Checked. ExecuteCommand then writes the inverse of Checked to each
' of those lines, so the two methods act as a toggle. Views whose model object is not a selection
' line are skipped by both.
Option Strict Off
Option Explicit On

''' <summary>
''' Summary of QDbCommandConstantSelection.
''' </summary>
Friend Class QDbCommandConstantSelection

    Inherits QDbCommandBase

    Protected Overrides Sub Init()

        Init("ConstantSelection", CType(-1, Integer), "330", "Constant selection")

    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)

        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsContextDependent = True
        pIsChanging = True
        pContextChangedForce = True

    End Sub

    Sub New(ByVal iApplicationData As QDbApplicationData)

        MyBase.New(iApplicationData)

    End Sub

    Sub New(ByVal iCommand As QDbCommandBase)

        MyBase.New(iCommand)

    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lForEnum As System.Collections.IEnumerator
        Try
            lForEnum = CurrentCommandContext.Views.GetEnumerator
            Do While lForEnum.MoveNext
                Dim lView As IQDView = CType(lForEnum.Current, IQDView)
                If TypeOf lView.ModelObject Is QDbSelectionLine Then
                    Dim lSelLine As QDbSelectionLine = CType(lView.ModelObject, QDbSelectionLine)
                    ' Every line gets the same value, even if the lines differ. For example, one
                    ' constant line and one non-constant line give Checked = False, so both lines
                    ' become constant.
                    lSelLine.LocalConstantSelection = Not Checked
                    Dim lSelection As QDbSelection = lSelLine.Selection
                    If Not lSelection Is Nothing Then
                        ' Marks the owning selection as changed so it is refreshed; lines without
                        ' a selection are only updated.
                        lSelection.Changed(False) = True
                    End If
                End If
            Loop
        Finally
            If TypeOf lForEnum Is IDisposable Then
                TryCast(lForEnum, IDisposable).Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Visible is forced on before the base call and then set to the Enabled state the base
    ''' computed, so the command is hidden whenever it is disabled.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        Visible = True
        MyBase.UpdateVisibleState(iCommandContext)
        Visible = Enabled
        ' Starts as True so the AndAlso below leaves it True only if every selection line found is
        ' constant.
        Dim lAllSelLinesConstant As Boolean = True
        Dim lSelLinesFound As Boolean = False
        Dim lForEnum As System.Collections.IEnumerator
        If iCommandContext.ViewsCount > 0 Then
            Try
                lForEnum = iCommandContext.Views.GetEnumerator
                Do While lForEnum.MoveNext
                    Dim lView As IQDView = CType(lForEnum.Current, IQDView)
                    If TypeOf lView.ModelObject Is QDbSelectionLine Then
                        Dim lSelLine As QDbSelectionLine = CType(lView.ModelObject, QDbSelectionLine)
                        lAllSelLinesConstant = lAllSelLinesConstant AndAlso lSelLine.LocalConstantSelection
                        lSelLinesFound = True
                    End If
                Loop
            Finally
                If TypeOf lForEnum Is IDisposable Then
                    TryCast(lForEnum, IDisposable).Dispose()
                End If
            End Try
            ' With no selection lines in the context, Checked keeps its previous value.
            If lSelLinesFound Then
                Checked = lAllSelLinesConstant
            End If
        End If

    End Sub


End Class

' Opens a query chosen in the server open dialog. ExecuteCommand calls the base OpenDialog for
' query objects and, on success, resets the QDbPriority counters and then loads the chosen query
' synchronously by its technical name. The tooltip and the status-bar description share text-pool
' key "022", and every other description type comes from the base class.
Imports System.ComponentModel

Imports com.sap.bi.et.common.BExClient
Imports com.sap.bi.et.common.BExObjects
Imports com.sap.bi.et.BExSharedImageList

''' ---------------------------------------------------------------------------------------------------
''' <summary>
''' Class implements the command for opening queries
''' </summary>
''' ---------------------------------------------------------------------------------------------------
Friend Class QDbCommandOpenQuery
    Inherits QDbCommandOpen

#Region "Methods"

    Protected Overrides Sub Init()
        Init("OpenQuery", QDgConstants.IconId.Open, "536", "Open...")
        ' The tooltip uses the same text as the status-bar description.
        pToolTip = QDgGlobal.TextPool("022", "Open Query...")
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region

#Region "Properties"
    ''' ------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Read-only. Needed to give the tooltip description
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------------
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the status-bar text is overridden.
            Select Case iDescriptionType
                Case QDeDescriptionType.StatusBar
                    Return QDgGlobal.TextPool("022", "Open Query...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property
#End Region 'Properties end

#Region "Methods"

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lObjectName As String = ""
        Dim lTitle As String = QDgGlobal.TextPool("129", "Open query: Choose query to open")
        Dim lObjectText As String = ""
        Dim lRet As Boolean
        ' Both strings come back ByRef. Offline, the name is "OFFLINE" and the load below still
        ' runs with that name.
        lRet = MyBase.OpenDialog(lTitle, lObjectText, lObjectName, BExObjectType.QUERY)
        If lRet Then
            'Reset counters
            QDbPriority.ResetCounters()
            ApplicationData.SyncLoadQuery(lObjectName)
        End If

        ' The result reflects whether the dialog succeeded, not whether the load succeeded.
        Return lRet

    End Function

#End Region 'Methods - region

#End Region

End Class

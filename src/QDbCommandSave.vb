' Saves the current element either through a local save dialog or through the server open/save
' services, then finishes the save on the server. SaveDialog picks the path: a non-query element,
' or any element while offline, uses a reused QDfSave dialog, and a query on a connected system
' goes through IsSaveQuery. IsSaveQuery stores the service result in mSaveAsNewResult, and
' SavePostProcess reads it to register the generated id, so SaveDialog has to run before
' SavePostProcess.
Option Strict Off
Option Explicit On

Imports com.sap.bi.et.BExOpenSaveServices
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.BExObjects

Friend Class QDbCommandSave
    Inherits QDbCommandBase

    ''' <summary>
    ''' Holds the result of the latest SaveObjectAsNew call. When it is Nothing, SavePostProcess
    ''' only refreshes the history entry.
    ''' </summary>
    Private mSaveAsNewResult As OSSaveAsNewResult = Nothing
    Protected Shared mIsSaving As Boolean
    Private mLocalSaveDialog As QDfSave

    Protected Overrides Sub Init()
        Init("Save", QDgConstants.IconId.Save, "031", "Save")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsContextDependent = False
        pMultiselectType = QDeMultiselect.Singleselect
        pIsForcingExecution = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' A query while connected gives False, so the server path is used. The same query offline
    ''' gives True, and so does any non-query type.
    ''' </summary>
    Private Function IsLocalDialog(ByVal iElementType As QDeElementType) As Boolean
        Return iElementType <> QDeElementType.Query OrElse Not (CommunicationFactory.Connected)
    End Function

    Protected Overridable Function SaveDialog(ByVal iTitle As String, ByRef cText As String, ByRef cName As String, ByVal iElementType As QDeElementType, ByVal iIsGeneratedName As Boolean) As Boolean
        Dim lResult As Boolean
        If IsLocalDialog(iElementType) Then
            If mLocalSaveDialog Is Nothing Then
                mLocalSaveDialog = New QDfSave
            End If
            Dim lOverwrite As Boolean
            ' With prefilled text and a name the user chose, CheckName can confirm the name first
            ' and the dialog is skipped.
            If cText <> "" AndAlso cName <> "" AndAlso Not (iIsGeneratedName) Then
                lOverwrite = mLocalSaveDialog.CheckName(cName, False)
            End If
            ' The dialog appears when a field is empty, the name was generated or CheckName did
            ' not confirm it. Save then updates cText and cName by reference.
            If cText = "" OrElse cName = "" OrElse iIsGeneratedName OrElse Not (lOverwrite) Then
                lOverwrite = mLocalSaveDialog.Save(iTitle, cText, cName)
            End If
            ' A confirmed dialog with an empty name still counts as a failed save.
            lResult = lOverwrite AndAlso cName <> ""
        Else
            Dim lValid As Boolean = IsSaveQuery(cText, cName, iElementType, iIsGeneratedName, iTitle)
            If lValid Then
                cName = cName
                cText = cText
                Return True
            End If
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Offline it returns True without contacting the server. When connected but the element uses
    ''' the local dialog, it does nothing and returns False.
    ''' </summary>
    Protected Function SavePostProcess(ByVal iGenUniId As String, Optional ByVal iElement As QDbElement = Nothing) As Boolean
        Dim lResult As Boolean
        Dim lElement As QDbElement
        If iElement Is Nothing Then
            lElement = ApplicationData.Query
        Else
            lElement = iElement
        End If
        If CommunicationFactory.Connected Then
            If Not (IsLocalDialog(lElement.ElementSubType)) Then
                Dim lOSServices As IOSServicesProvider = OSServicesFactory.GetOpenSaveServicesProvider()
                Dim lPostProcessResults As OSPostProcSaveAsNewResult
                If Not mSaveAsNewResult Is Nothing Then
                    lPostProcessResults = New OSPostProcSaveAsNewResult
                    ' The generated id becomes the object key before post-processing. Updating
                    ' either the folder entry or the history entry counts as success.
                    mSaveAsNewResult.ObjectInfo.ObjKey = iGenUniId
                    lPostProcessResults = lOSServices.PostProcessSaveAsNew(mSaveAsNewResult, Nothing)
                    lResult = lPostProcessResults.FolderEntryUpdated OrElse lPostProcessResults.HistoryEntryUpdated
                Else
                    lResult = lOSServices.UpdateHistoryEntry(BExObjectType.Query, iGenUniId, Nothing)
                End If
            End If
        Else
            lResult = True
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' When the service returns Nothing, the function ends without a Return and yields False.
    ''' </summary>
    Private Function IsSaveQuery(ByRef cText As String, ByRef cName As String, ByVal iElementType As QDeElementType, ByVal iIsGeneratedName As Boolean, ByVal iTitle As String) As Boolean
        Dim lOSServices As IOSServicesProvider = OSServicesFactory.GetOpenSaveServicesProvider()
        Dim lSaveAsNewResult As OSSaveAsNewResult = lOSServices.SaveObjectAsNew(BExObjectType.Query, cName, cText, Nothing, iTitle, Nothing)
        mSaveAsNewResult = lSaveAsNewResult
        If Not lSaveAsNewResult Is Nothing Then
            ' A technical name starting with "2C" is rejected with a message, and the service is
            ' called again with the same arguments until it returns another name or Nothing.
            If lSaveAsNewResult.ObjectInfo.ObjTechName.StartsWith("2C") Then
                QDgGlobal.MessageBox(QDgGlobal.TextPool("ZA1", "Query name start with 2C has been reserved for the CDS View. Enter different query name"))
                Return IsSaveQuery(cText, cName, iElementType, iIsGeneratedName, iTitle)
            Else
                cName = lSaveAsNewResult.ObjectInfo.ObjTechName
                cText = lSaveAsNewResult.ObjectInfo.ObjText
                Return True
            End If
        End If
    End Function

End Class

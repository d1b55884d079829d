' Applies one or more property changes from the properties window to every element in the current
' context. Callers set Properties, or Property for a single change, before execution. For each
' element, ExecuteCommand records the old value of every affected property in the undo buffer.
' Undo and Redo both run FromUndo, which first captures the current values into the opposite
' buffer and then restores. Repeated undo/redo therefore swaps between the two states.
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.common.appl

''' ---------------------------------------------------------------------------------------------------
''' <summary>
''' Implements propertychange command - where property is changed in properties window
''' </summary>
''' ---------------------------------------------------------------------------------------------------
Friend Class QDbCommandPropertyChange
    Inherits QDbCommandBase

#Region "Member Variables"
    ''' <summary>
    ''' Keyed by element. Each value is a Hashtable from property name to QDhPropertyUndo.
    ''' </summary>
    Private mUndoBuffer As Hashtable
    Private mRedoBuffer As Hashtable
    Private mProperties() As Object
    Private mMessages() As Object
#End Region

#Region "Constructors/Destructors"

    Protected Overrides Sub Init()
        Init("PropertyChange", QDgConstants.IconId.Properties, String.Empty, "PropertyChange")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Forces a context-changed notification after this command.
        pContextChangedForce = True
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region

#End Region

#Region "Properties"

    Public Property Properties() As Object()
        Get
            Return mProperties
        End Get
        Set(ByVal Value() As Object)
            mProperties = Value
        End Set
    End Property


    ''' <summary>
    ''' Single-property access. Get reads element 0 of Properties, and Set replaces the whole array
    ''' with a one-element array.
    ''' </summary>
    Public Property [Property]() As QDpPropertyMulti
        Get
            Return CType(mProperties(0), QDpPropertyMulti)
        End Get
        Set(ByVal Value As QDpPropertyMulti)
            mProperties = New Object(0) {}
            mProperties(0) = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored for callers. UpdateProperties takes messages from each property's own Messages
    ''' instead.
    ''' </summary>
    Public Property Messages() As Object()
        Get
            Return mMessages
        End Get
        Set(ByVal Value() As Object)
            mMessages = Value
        End Set
    End Property

#End Region 'Properties - region

#Region "Methods"
    ''' ----------------------------------------------------------------------------------------------------------------                      
    ''' <summary>
    ''' Undo and redo update changes properties of elements  
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Protected Overrides Function ExecuteCommand() As Boolean
        ' New buffers for every execution, so earlier undo data of this instance is discarded.
        mUndoBuffer = New Hashtable
        mRedoBuffer = New Hashtable

        Return UpdateProperties(mUndoBuffer)

    End Function

    Public Overrides Function Undo() As Boolean
        FromUndo(mUndoBuffer, mRedoBuffer)
        Return True
    End Function

    Public Overrides Function Redo() As Boolean
        FromUndo(mRedoBuffer, mUndoBuffer)
        Return True

    End Function

    ''' <summary>
    ''' Returns False at the first view whose object is not a QDbElement, although elements handled
    ''' before it keep their changes and undo entries. With no views it returns False. Otherwise it
    ''' returns True once at least one element has been processed.
    ''' </summary>
    Private Function UpdateProperties(ByVal iUndoBuffer As Hashtable) As Boolean
        Dim lElement As QDbElement
        Dim lProperty As QDpPropertyMulti
        Dim lPropertyBase As QDpPropertyBase
        Dim lUndo As QDhPropertyUndo
        For Each lView As IQDView In CurrentCommandContext.Views
            If TypeOf lView.ModelObject Is QDbElement Then
                lElement = CType(lView.ModelObject, QDbElement)
                ' Loop over all propertychange commands in the propertychangelist
                Dim lSingleUndoBuffer As New Hashtable
                For Each lProperty In mProperties
                    lPropertyBase = lProperty.PropertyGet(lElement)
                    lUndo = lPropertyBase.ToUndo
                    ' The old value is stored before the change. Two properties with the same undo
                    ' name make Hashtable.Add throw ArgumentException.
                    lSingleUndoBuffer.Add(lUndo.Name, lUndo)
                    If lProperty.PropertyChange(lElement) Then
                        ' Changed is set only when PropertyChange reports an actual change, and it
                        ' is never reset here.
                        lElement.Changed = True
                    End If

                    ' Priority properties of structure members are reported to the query when the
                    ' new priority handling is active.
                    If QDgCapabilities.IsPropertyPrio_New AndAlso TypeOf lPropertyBase Is IQDPropertyPrio AndAlso TypeOf lPropertyBase.pOwner Is IQDStructureMember Then
                        CurrentQuery.PrioChanged(CType(lPropertyBase, IQDPropertyPrio))
                    End If

                    Dim lMessage As QDbMessage
                    ' The message is cleared first and then each message is assigned in turn, so
                    ' only the last one remains on the property.
                    lPropertyBase.Message = Nothing
                    For Each lMessage In lProperty.Messages
                        lPropertyBase.Message = lMessage
                    Next
                Next
                ' The same element appearing in two views would make this Add throw.
                iUndoBuffer.Add(lElement, lSingleUndoBuffer)

                UpdateProperties = True
            Else
                Return False
            End If
        Next
    End Function

    ''' <summary>
    ''' Both the element and the property name must exist in the buffer, because FromUndo calls this
    ''' for every property in mProperties.
    ''' </summary>
    Private Function GetSingleUndo(ByVal iUndoBuffer As Hashtable, ByVal iElement As QDbElement, ByVal iPropertyName As String) As QDhPropertyUndo
        Return CType(CType(iUndoBuffer(iElement), Hashtable)(iPropertyName), QDhPropertyUndo)
    End Function

    Private Sub FromUndo(ByVal iUndoBuffer As Hashtable, ByVal iRedoBuffer As Hashtable)
        ' The target buffer is emptied first and then rebuilt from the current values. Example:
        ' Undo fills the redo buffer with the new values and restores the old ones, and Redo then
        ' does the reverse.
        iRedoBuffer.Clear()
        Dim lElement As QDbElement
        Dim lProperty As QDpPropertyMulti
        Dim lPropertyBase As QDpPropertyBase
        Dim lUndo As QDhPropertyUndo
        Dim lSingleRedoBuffer As Hashtable
        For Each lView As IQDView In CurrentCommandContext.Views
            ' Only asserted. A non-element object would still reach the cast below.
            Log.Debug.Assert(TypeOf lView.ModelObject Is QDbElement, QDgGlobal.DisplayClassAndMethod & "- wrong object type detected", "")
            lElement = CType(lView.ModelObject, QDbElement)
            ' Analog to UpdateProperty, loop over all propertychanges 
            lSingleRedoBuffer = New Hashtable
            For Each lProperty In mProperties
                lPropertyBase = lProperty.PropertyGet(lElement)
                lUndo = lPropertyBase.ToUndo
                lSingleRedoBuffer.Add(lUndo.Name, lUndo)
                lPropertyBase.FromUndo(GetSingleUndo(iUndoBuffer, lElement, lPropertyBase.Name))
            Next
            iRedoBuffer.Add(lElement, lSingleRedoBuffer)
        Next
        ' Scrolls the affected views into sight after the restore.
        MainWindow.EnsureVisible(CurrentCommandContext.Views)
    End Sub

    ''' <summary>
    ''' mProperties is cleared on this instance after the base clone has been made.
    ''' </summary>
    Public Overrides Function Clone(ByVal iCommandContext As QDbCommandContext) As QDbCommandBase
        Clone = CType(MyBase.Clone(iCommandContext), QDbCommandPropertyChange)
        mProperties = Nothing
    End Function

    Public Sub ForceExecution(ByVal iForce As Boolean)
        ' Sets the base flag that forces execution of this command.
        pIsForcingExecution = iForce
    End Sub

#End Region 'Methods - region

End Class

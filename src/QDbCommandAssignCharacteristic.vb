Imports com.sap.bi.et.common.appl

''' <summary>
''' QDbCommandAssignCharacteristic: AssignCharacteristic tp given condition or set selected state in selection chooser
''' </summary>
Friend Class QDbCommandAssignCharacteristic
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("AssignCharacteristic", -1, "466", "Assign Characteristic")
    End Sub

    Protected Overrides Overloads Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Assigned after MyBase.Init, so it overrides the base setting.
        pContextChangedForce = True
    End Sub

    ''' <summary>
    ''' Holds the characteristic used
    ''' </summary>
    ''' <value>The characteristic assigned to the condition</value>
    ''' <remarks></remarks>
    Public Property Characteristic() As QDbCharacteristic
        Get
            Return mCharacteristic
        End Get
        Set(ByVal Value As QDbCharacteristic)
            mCharacteristic = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the state of a checkstate for selection chooser
    ''' </summary>
    ''' <value>CheckState</value>
    Public Property Checked() As Windows.Forms.CheckState
        Get
            Return mChecked
        End Get
        Set(ByVal Value As Windows.Forms.CheckState)
            mChecked = Value
        End Set
    End Property

    ''' <summary>
    ''' Both values stay set after execution. A repeated run assigns the same characteristic and
    ''' state again unless the caller changes them.
    ''' </summary>
    Private mCharacteristic As QDbCharacteristic = Nothing
    ''' <summary>
    ''' Starts as Indeterminate, which is passed on unchanged if the caller never sets Checked.
    ''' </summary>
    Private mChecked As Windows.Forms.CheckState = Windows.Forms.CheckState.Indeterminate

    ''' <summary>
    ''' Loops over all cells of the condition and calls cell.AssignCharacteristic.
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
                ' Every view must hold a QDbCondition; any other model object makes the cast
                ' throw.
                Dim lCondition As QDbCondition = CType(lView.ModelObject, QDbCondition)
                ' Every selected condition receives the same characteristic and check state. A
                ' Nothing characteristic is passed through as is.
                lCondition.AssignCharacteristic(mCharacteristic, mChecked)
                lCondition.Changed(False) = True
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

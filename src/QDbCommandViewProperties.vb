''' <summary>
''' View command for the property pages. Besides the base open and close behaviour, it remembers the
''' QDuPropPages control hosted inside its view control.
''' </summary>
Friend Class QDbCommandViewProperties
    Inherits QDbCommandViewBase

    Private mPropertyControl As QDuPropPages
    Private mIsInForm As Boolean

    Protected Overrides Sub Init()
        Init("ViewProperties", QDgConstants.IconId.Properties, "026", "Properties", QDeAreaType.PropertySelector)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean
        MyBase.ExecuteCommand()
    End Function


    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

    Public Overrides Property ViewControl() As System.Windows.Forms.Control
        Get
            Return MyBase.ViewControl
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            MyBase.ViewControl = Value
            ' Exit For means only the first child is examined. If that child is not a
            ' QDuPropPages, mPropertyControl keeps its previous value.
            For Each lControl As System.Windows.Forms.Control In Value.Controls()
                If TypeOf lControl Is QDuPropPages Then
                    mPropertyControl = CType(lControl, QDuPropPages)
                End If
                Exit For
            Next
            ' This flag is cleared every time a view control is assigned.
            mIsInForm = False
        End Set
    End Property

End Class

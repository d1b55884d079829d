''' <summary>
''' Root of a grid view: a QDbViewCell that also holds the structure members its rows and columns
''' come from. It is built and pooled by key exactly like a plain cell, and child cells forward
''' their redisplay notifications to it.
''' </summary>
Friend Class QDbViewCellRoot
    Inherits QDbViewCell

    Private mRowSource As IQDStructureMember
    Private mColumnSource As IQDStructureMember

    ''' <summary>
    ''' Shared placeholder root built once through the private constructor. It is registered with
    ''' QDbViewManager but never added to the view pool.
    ''' </summary>
    Public Shared Empty As QDbViewCellRoot = New QDbViewCellRoot("QDbViewCell-EmptyRoot")

    Private Sub New(ByVal iKey As String)
        MyBase.New(iKey)
    End Sub

    ''' <summary>
    ''' Uses the same key scheme as QDbViewCell.Create, so a root and a plain cell with equal area
    ''' type and instance id share one pool slot.
    ''' </summary>
    Public Shared Function Create(ByVal iDisplayContext As QDbDisplayContext, ByVal iInstanceId As String) As QDbViewCellRoot
        Dim lInstanceID As String

        If iDisplayContext.AreaType = QDeAreaType.DebugView Then
            lInstanceID = QDgGlobal.NewVirtualKey
        Else
            If iDisplayContext.ViewKeyExtension = "" Then
                lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId)
            Else
                lInstanceID = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId + "(" + iDisplayContext.ViewKeyExtension + ")")
            End If
        End If

        Dim lCreateCell As IQDView = QDbViewManager.ViewPool(lInstanceID)
        If lCreateCell Is Nothing Then
            lCreateCell = New QDbViewCellRoot(lInstanceID)
            lCreateCell.DisplayContext = iDisplayContext
            QDbViewManager.ViewPool.Add(lCreateCell, False)
        End If
        Return lCreateCell
    End Function

    ''' <summary>
    ''' Row and column sources are only stored here, and nothing in this class reads them.
    ''' </summary>
    Public Property RowSource() As IQDStructureMember
        Get
            Return mRowSource
        End Get

        Set(ByVal Value As IQDStructureMember)
            mRowSource = Value
        End Set
    End Property

    Public Property ColumnSource() As IQDStructureMember
        Get
            Return mColumnSource
        End Get

        Set(ByVal Value As IQDStructureMember)
            mColumnSource = Value
        End Set
    End Property

End Class

''' <summary>
''' Command to create a new restricted keyfigure
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandNewRestricted
    Inherits QDbCommandNewBase
    ''' <summary>
    ''' The server permission check runs at most once per command instance; later state updates
    ''' reuse the stored result.
    ''' </summary>
    Dim mBackendCheck As Boolean = True
    ''' <summary>
    ''' Zero keeps the command enabled; any other value disables it.
    ''' </summary>
    Dim mCreateRKFAuthtyCheck As Integer = 0
    Protected Overrides Sub Init()
        Init("NewRestricted", -1, "246", "New restricted keyfigure")
    End Sub

    ''' <summary>
    ''' Init for derived classes
    ''' </summary>
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pIsContextDependent = True
        pIsChanging = True
        pIsThreaded = False

    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Returns False and creates nothing when the info provider has no restricted keyfigure
    ''' collection.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lRKFs As QDcElementMeta
        Dim lRKF As QDbRestrictedKeyfigure
        Dim lRKFsSource As QDbInfoProvider
        Dim lDisplayObject As IQDDisplayable
        Dim lInsertIndex As Integer = 0
        Const LC_PROCNAME As String = "ExecuteCommand"

        lDisplayObject = CurrentCommandContext.FirstView.ModelObject

        lRKFsSource = ApplicationData.InfoProvider
        lRKFs = lRKFsSource.RestrictedKeyfigures
        If Not lRKFs Is Nothing Then
            If TypeOf lDisplayObject Is QDbElement Then
                ' The new keyfigure goes directly after the selected element; if the selection is
                ' not an element, index 0 puts it at the top of the list.
                lInsertIndex = lRKFs.IndexOf(CType(lDisplayObject, QDbElement)) + 1    'Insert after selected object
            End If
            'Create new restricted keyfigure
            lRKF = New QDbRestrictedKeyfigure()
            lRKF.InfoProvider = lRKFsSource
            lRKF.Changed(False) = True
            lRKF.Name.Generate(ApplicationData)
            lRKFs.ExpandOnNextRefresh = True
            ' Unlike the calculated keyfigure command, this one also expands the collection for
            ' the Nil area before inserting.
            lRKFs.Expanded(QDeAreaType.Nil) = True

            lRKFs.Insert(lInsertIndex, lRKF)

            If lRKFs.Count = 1 Then
                'When adding the first keyfigure, the infoprovider keyfigure must switch to a structure so
                'it can contain the new restricted keyfigure - therefore a complete redisplay is necessary
                lRKFsSource.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
            End If
            lRKF.EditOnNextRefresh = CurrentCommandContext.AreaType
            Return True
        Else
            Return False   'A new RKF cannot be created because currently there are no keyfigures in the InfoProvider
        End If
    End Function

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' When this mode is OFF, the command is disabled without asking the server, and the check
        ' is marked as done.
        If QDgCapabilities.B4HanaMode() = Communication.BExSAPConnection.B4HanaModeValues.OFF Then
            mBackendCheck = False
            mCreateRKFAuthtyCheck = 1
        End If
        If mBackendCheck = True Then
            Communication.CommunicationFactory.RZX0.rszxComponentAuthtyCheck(String.Empty, String.Empty,
          String.Empty, String.Empty, QDgEnum.ToAbap(QDeElementType.RestrictedKeyfigure), "01", mCreateRKFAuthtyCheck)
            ' Cleared so the server is asked only once, whatever the result.
            mBackendCheck = False
        End If

        ' Only a zero result lets the base class decide the state; otherwise the command stays
        ' disabled.
        If mCreateRKFAuthtyCheck = 0 Then
            MyBase.UpdateVisibleState(iCommandContext)
        Else
            Enabled = 0
        End If
    End Sub


End Class

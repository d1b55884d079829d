''' <summary>
''' Command to create a new calculated keyfigure
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandNewCalculated
    Inherits QDbCommandNewBase
    ''' <summary>
    ''' The server permission check runs at most once per command instance; later state updates
    ''' reuse the stored result.
    ''' </summary>
    Dim mBackendCheck As Boolean = True
    ''' <summary>
    ''' Zero keeps the command enabled; any other value disables it.
    ''' </summary>
    Dim mCreateCKFAuthtyCheck As Integer = 0
    Protected Overrides Sub Init()
        Init("NewCalculated", -1, "247", "New calculated keyfigure")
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
    ''' Returns False and creates nothing when the info provider has no calculated keyfigure
    ''' collection.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean

        Dim lCKFs As QDcElementMeta
        Dim lCKF As QDbCalculatedKeyfigure
        Dim lCKFsSource As QDbInfoProvider
        Dim lDisplayObject As IQDDisplayable
        Dim lInsertIndex As Integer = 0

        lDisplayObject = CurrentCommandContext.FirstView.ModelObject

        lCKFsSource = ApplicationData.InfoProvider
        lCKFs = lCKFsSource.CalculatedKeyfigures
        If Not lCKFs Is Nothing Then
            If TypeOf lDisplayObject Is QDbElement Then
                ' The new keyfigure goes directly after the selected element; if the selection is
                ' not an element, index 0 puts it at the top of the list.
                lInsertIndex = lCKFs.IndexOf(CType(lDisplayObject, QDbElement)) + 1     'Insert after selected object
            End If

            'Create new calculated keyfigure
            lCKF = New QDbCalculatedKeyfigure(False)
            lCKF.InfoProvider = lCKFsSource
            lCKF.Changed(False) = True
            lCKF.Name.Generate(ApplicationData)
            lCKFs.ExpandOnNextRefresh = True
            lCKFs.Insert(lInsertIndex, lCKF)
            lCKF.EditOnNextRefresh = CurrentCommandContext.AreaType
            If lCKFs.Count = 1 Then
                'When adding the first keyfigure, the infoprovider keyfigure must switch to a structure so
                'it can contain the new calculated keyfigure - therefore a complete redisplay is necessary
                lCKFsSource.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
            End If
            Return True
        Else
            Return False   'A new CKF cannot be created because currently there are no keyfigures in the InfoProvider
        End If
    End Function

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' When this mode is OFF, the command is disabled without asking the server, and the check
        ' is marked as done.
        If QDgCapabilities.B4HanaMode() = Communication.BExSAPConnection.B4HanaModeValues.OFF Then
            mBackendCheck = False
            mCreateCKFAuthtyCheck = 1
        End If
        If mBackendCheck = True Then
            Communication.CommunicationFactory.RZX0.rszxComponentAuthtyCheck(String.Empty, String.Empty,
            String.Empty, String.Empty, QDgEnum.ToAbap(QDeElementType.CalculatedKeyfigure), "01", mCreateCKFAuthtyCheck)
            ' Cleared so the server is asked only once, whatever the result.
            mBackendCheck = False
        End If
        ' Only a zero result lets the base class decide the state; otherwise the command stays
        ' disabled.
        If mCreateCKFAuthtyCheck = 0 Then
            MyBase.UpdateVisibleState(iCommandContext)
        Else
            Enabled = 0
        End If
    End Sub


End Class

' Captures one paste: application data, the paste command, and the source and target command
' contexts. Init reduces each context to its first view, that view's model object and the
' context's area type, plus the source's cut flag. The check functions then classify Source,
' Target and the two area types through QDgGlobal.TypeChecks and QDgGlobal.AreaChecks.
' NewTargetView and IsForwarded are writable state that Init clears.
Option Strict On
Option Explicit On
Friend Class QDbPasteInfo
    Private mApplicationData As QDbApplicationData
    Private mPasteCommand As QDbCommandPaste
    ''' <summary>
    ''' This leaves the contexts unset, so Init must run before anything reads them.
    ''' </summary>
    Public Sub New()
        mNewTargetView = Nothing
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData, ByVal iPasteCommand As QDbCommandPaste, ByVal iSourceContext As QDbCommandContext, ByVal iTargetContext As QDbCommandContext)
        Init(iApplicationData, iPasteCommand, iSourceContext, iTargetContext)
    End Sub

    ''' <summary>
    ''' Init can run again on an existing instance, since it overwrites every field and resets
    ''' NewTargetView and IsForwarded.
    ''' </summary>
    Public Sub Init(ByVal iApplicationData As QDbApplicationData, ByVal iPasteCommand As QDbCommandPaste, ByVal iSourceContext As QDbCommandContext, ByVal iTargetContext As QDbCommandContext)
        mNewTargetView = Nothing

        mIsForwarded = False

        mApplicationData = iApplicationData
        mPasteCommand = iPasteCommand
        mSourceContext = iSourceContext
        mTargetContext = iTargetContext

        ' Only the first view of each context supplies Source or Target. Without a view the object
        ' is Nothing and the area type takes the enum's default value, so the type checks then
        ' receive Nothing.
        mSourceView = iSourceContext.FirstView
        If mSourceView IsNot Nothing Then
            mSource = mSourceView.ModelObject
            mSourceAreaType = iSourceContext.AreaType
        Else
            mSource = Nothing
            mSourceAreaType = Nothing
        End If

        ' The cut flag comes from the source context even when that context has no view.
        mIsCut = iSourceContext.IsCut

        mTargetView = iTargetContext.FirstView
        If mTargetView IsNot Nothing Then
            mTarget = mTargetView.ModelObject
            mTargetAreaType = iTargetContext.AreaType
        Else
            mTarget = Nothing
            mTargetAreaType = Nothing
        End If
    End Sub

    ''' <summary>
    ''' This asks the whole source context, so it covers items beyond the first view that Source
    ''' reflects.
    ''' </summary>
    Public Function SourceContains(ByVal iDisplayable As IQDDisplayable) As Boolean
        Return mSourceContext.Contains(iDisplayable)
    End Function

    Private mSourceContext As QDbCommandContext
    Private mTargetContext As QDbCommandContext

    Private mSourceView As IQDView
    Private mSource As IQDDisplayable
    Private mSourceAreaType As QDeAreaType

    Private mTargetView As IQDView
    Private mTarget As IQDDisplayable
    Private mTargetAreaType As QDeAreaType

    Private mIsCut As Boolean

#Region "Properties <Source/Target>"
    Public ReadOnly Property ApplicationData() As QDbApplicationData
        Get
            Return mApplicationData
        End Get
    End Property

    Public ReadOnly Property SourceContext() As QDbCommandContext
        Get
            Return mSourceContext
        End Get
    End Property

    Public ReadOnly Property TargetContext() As QDbCommandContext
        Get
            Return mTargetContext
        End Get
    End Property

    Public ReadOnly Property SourceView() As IQDView
        Get
            Return mSourceView
        End Get
    End Property

    ''' <summary>
    ''' This returns all views of the source context, whereas SourceView is only the first.
    ''' </summary>
    Public ReadOnly Property SourceViews() As QDcView
        Get
            Return mSourceContext.Views
        End Get
    End Property

    Public ReadOnly Property Source() As IQDDisplayable
        Get
            Return mSource
        End Get
    End Property

    Public ReadOnly Property SourceAreaType() As QDeAreaType
        Get
            Return mSourceAreaType
        End Get
    End Property

    Public ReadOnly Property TargetView() As IQDView
        Get
            Return mTargetView
        End Get
    End Property

    Public ReadOnly Property Target() As IQDDisplayable
        Get
            Return mTarget
        End Get
    End Property

    Public ReadOnly Property TargetAreaType() As QDeAreaType
        Get
            Return mTargetAreaType
        End Get
    End Property

    Public ReadOnly Property IsCut() As Boolean
        Get
            Return mIsCut
        End Get
    End Property

    ''' <summary>
    ''' Availability means Init found a view, not that the view's model object is set.
    ''' </summary>
    Public ReadOnly Property SourceAvailable() As Boolean
        Get
            Return Not mSourceView Is Nothing
        End Get
    End Property

    Public ReadOnly Property TargetAvailable() As Boolean
        Get
            Return Not mTargetView Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' The target view chosen during paste handling; both constructors and Init reset it to
    ''' Nothing.
    ''' </summary>
    Private mNewTargetView As IQDView = Nothing
    Public Property NewTargetView() As IQDView
        Set(ByVal value As IQDView)
            mNewTargetView = value
        End Set
        Get
            Return mNewTargetView
        End Get
    End Property
#End Region

    Public ReadOnly Property PasteCommand() As QDbCommandPaste
        Get
            Return mPasteCommand
        End Get
    End Property


    ''' <summary>
    ''' Only Init and this setter change the forwarded flag.
    ''' </summary>
    Private mIsForwarded As Boolean
    Public Property IsForwarded() As Boolean
        Get
            Return mIsForwarded
        End Get
        Set(ByVal iValue As Boolean)
            mIsForwarded = iValue
        End Set
    End Property


#Region "Source Checks"
    ''' <summary>
    ''' False unless Source is a QDbVariable, in which case its IsCurrentMember decides.
    ''' </summary>
    Public Function SourceIsCurrentMember() As Boolean
        SourceIsCurrentMember = False

        If TypeOf Source Is QDbVariable Then
            SourceIsCurrentMember = (CType(Source, QDbVariable).IsCurrentMember)
        End If
    End Function

    ''' <summary>
    ''' Each source check hands Source to the matching QDgGlobal.TypeChecks test, with no own null
    ''' handling.
    ''' </summary>
    Public Function SourceIsValueType() As Boolean
        Return QDgGlobal.TypeChecks.IsValueType(Source)
    End Function

    Public Function SourceIsCharacteristic() As Boolean
        Return QDgGlobal.TypeChecks.IsCharacteristic(Source)
    End Function

    Public Function SourceIsElement() As Boolean
        Return QDgGlobal.TypeChecks.IsElement(Source)
    End Function

    Public Function SourceIsDrilldown() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(Source)
    End Function

    Public Function SourceIsStructure() As Boolean
        Return QDgGlobal.TypeChecks.IsStructure(Source)
    End Function

    Public Function SourceIsStructureMember() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(Source)
    End Function

    Public Function SourceIsRange() As Boolean
        Return QDgGlobal.TypeChecks.IsRange(Source)
    End Function

    Public Function SourceIsBaseKeyfigure() As Boolean
        Return QDgGlobal.TypeChecks.IsBaseKeyfigure(Source)
    End Function

    Public Function SourceIsCalculatedKeyfigure() As Boolean
        Return QDgGlobal.TypeChecks.IsCalculatedKeyfigure(Source)
    End Function

    Public Function SourceIsRestrictedKeyfigure() As Boolean
        Return QDgGlobal.TypeChecks.IsRestrictedKeyfigure(Source)
    End Function

    Public Function SourceIsKeyfigure() As Boolean
        Return QDgGlobal.TypeChecks.IsKeyfigure(Source)
    End Function

    Public Function SourceIsFilter() As Boolean
        Return QDgGlobal.TypeChecks.IsFilter(Source)
    End Function

    Public Function SourceIsAllowedInQueryView() As Boolean
        Return QDgGlobal.TypeChecks.IsAllowedInQueryView(Source)
    End Function

    Public Function SourceIsAllowedInFlat() As Boolean
        Return QDgGlobal.TypeChecks.IsAllowedInFlat(Source)
    End Function

    Public Function SourceIsAllowedInFilter() As Boolean
        Return QDgGlobal.TypeChecks.IsAllowedInFilter(Source)
    End Function

    Public Function SourceIsAttribute() As Boolean
        Return QDgGlobal.TypeChecks.IsAttribute(Source)
    End Function

    Public Function SourceIsCell() As Boolean
        Return QDgGlobal.TypeChecks.IsCell(Source)
    End Function

    Public Function SourceIsException() As Boolean
        Return QDgGlobal.TypeChecks.IsException(Source)
    End Function

    Public Function SourceIsCondition() As Boolean
        Return QDgGlobal.TypeChecks.IsCondition(Source)
    End Function
#End Region

#Region "Target Checks"
    ''' <summary>
    ''' This classifies Target with the same structure-member test used for Source.
    ''' </summary>
    Public Function TargetIsStructureMember() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(Target)
    End Function
#End Region

#Region "Area Checks"
    ''' <summary>
    ''' The area checks test the area types captured by Init, not the model objects.
    ''' </summary>
    Public Function SourceAreaIsRowsCols() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsRowsCols(SourceAreaType)
    End Function

    Public Function SourceAreaIsSelectionInfoProvider() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsSelectionInfoProvider(SourceAreaType)
    End Function

    Public Function SourceAreaIsInfoProvider() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsInfoProvider(SourceAreaType)
    End Function

    Public Function TargetAreaIsFilter() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsFilter(TargetAreaType)
    End Function

    Public Function TargetAreaIsSheet() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsSheet(TargetAreaType)
    End Function

    Public Function TargetAreaIsFlat() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsFlat(TargetAreaType)
    End Function

    Public Function TargetAreaIsInfoProvider() As Boolean
        Return QDgGlobal.AreaChecks.AreaIsInfoProvider(TargetAreaType)
    End Function
#End Region

End Class

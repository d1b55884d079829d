' QDbInfoProvider holds the metadata of one InfoProvider: its info objects, key figures,
' dimensions, structures, filters, sheets and calculated and restricted key figures, each in its
' own collection. Create finds the instance in the global InfoProviders collection or registers a
' new one, and the load-on-demand overload then calls Load, which fills the core collections from
' one remote call. Structures, filters and calculated or restricted key figures are fetched later
' and on request through GetStructures, GetSelectionObjects and GetValues, while AddElement puts
' newly saved elements at the front of the recent lists. ToDisplayDetail turns the collections
' into view nodes for the current display area, and the Exist properties decide which of those
' nodes appear. A successful Load makes the instance the shared current provider and clears the
' shared force-load flag.
Option Strict On

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Friend Class QDbInfoProvider
    Inherits QDbNamedObject


#Region "Fields"

    ''' <summary>
    ''' Set only at the end of a successful Load, so it refers to the provider loaded most recently,
    ''' not the one created most recently.
    ''' </summary>
    Private Shared msCurrentInfoProvider As QDbInfoProvider
    ''' <summary>
    ''' When True, the loading Create overload reloads a provider even if it is already loaded; a
    ''' successful Load sets it back to False.
    ''' </summary>
    Private Shared msForceLoad As Boolean
    ''' <summary>
    ''' Every info object built by Load; Load later looks them up by IOBJNM in its attribute and
    ''' dimension passes.
    ''' </summary>
    Private mInfoObjects As New QDcInfoObject(Me, "QDbInfoProvider-InfoObjects")
    ''' <summary>
    ''' A subset of mInfoObjects: only the characteristics that Load attached to a dimension.
    ''' InfoObjects returns it for the InDimensions filter.
    ''' </summary>
    Private mInfoObjectsInDimensions As New QDcInfoObject(Me, "QDbInfoProvider-InfoObjectsInDimensions")
    ''' <summary>
    ''' Filled by Load with each info object of type QDbKeyFigure, then, under IsApolloBeta, also
    ''' from the hierarchy table.
    ''' </summary>
    Private mKeyFigures As New QDcKeyFigure(Me, "QDbInfoProvider-KeyFigures")
    ''' <summary>
    ''' Comes from the dimension table, plus any dimension named only on a characteristic row and
    ''' missing from that table.
    ''' </summary>
    Private mDimensions As New QDcDimensionMeta(Me, "QDbInfoProvider-Dimensions")

    ' Sheets
    Private mSheets As New QDcNodeMeta("QDbInfoProvider-Sheets")
    ''' <summary>
    ''' Load only clears the sheet lists and never fills them. The constructor groups all three
    ''' under mSheets for display.
    ''' </summary>
    Private mSheetsRecent As New QDcElementMeta(Me, QDeInfoObjectType.SheetsRecent, "QDbInfoProvider-RecentSheets")
    Private mSheetsOneDimension As New QDcElementMeta(Me, QDeInfoObjectType.SheetsOneDimension, "QDbInfoProvider-SheetOneDimension")
    Private mSheetsTwoDimension As New QDcElementMeta(Me, QDeInfoObjectType.SheetsTwoDimension, "QDbInfoProvider-SheetTwoDimension")
    ' Structures
    Private mStructures As New QDcNodeMeta("QDbInfoProvider-Structures")
    ''' <summary>
    ''' Filled by AddStructure and GetValues. The constructor puts only the key-figure and normal
    ''' lists under the mStructures node.
    ''' </summary>
    Private mStructuresRecent As New QDcElementMeta(Me, QDeInfoObjectType.StructuresRecent, "QDbInfoProvider-RecentStructures")
    ''' <summary>
    ''' AddStructure keeps a structure in only one of these two lists and moves it across when its
    ''' IsKeyfigure value differs from the list it is in.
    ''' </summary>
    Private mStructuresKeyfigure As New QDcElementMeta(Me, QDeInfoObjectType.StructuresKeyfigure, "QDbInfoProvider-KeyfigureStructures")
    Private mStructuresNormal As New QDcElementMeta(Me, QDeInfoObjectType.StructuresNonKeyfigure, "QDbInfoProvider-NormalStructures")

    ' CalculatedKeyfigures
    Private mCalculatedKeyfigures As New QDcElementMetaHierarchy(Me, QDeInfoObjectType.CalculatedKeyFigures, "QDbInfoProvider-CalculatedKeyfigures")
    ' restricted keyfigures
    Private mRestrictedKeyfigures As New QDcElementMetaHierarchy(Me, QDeInfoObjectType.RestrictedKeyFigures, "QDbInfoProvider-RestrictedKeyfigures")
    ''' <summary>
    ''' These flags are passed into the remote call in Load. The Exist properties OR each flag with
    ''' the count of the matching list, so a group can show before its contents are fetched.
    ''' </summary>
    Private mCalculatedExist As Boolean
    Private mRestrictedExist As Boolean
    Private mStructuresExist As Boolean
    ' only for display not reading
    Private mSheetsExist As Boolean
    ''' <summary>
    ''' Set from the capabilities record in Load. SheetsExist and FilterExist combine them with list
    ''' counts and a capability check.
    ''' </summary>
    Private mFilterExist As Boolean
    ''' <summary>
    ''' Set to True only after a successful Load. Nothing in this class resets it.
    ''' </summary>
    Private mIsLoaded As Boolean
    ''' <summary>
    ''' Copied from INPUT_ALLOWED in the capabilities record on each successful Load.
    ''' </summary>
    Private mInputAllowed As Boolean

    '//// -- Filter
    Private mFilters As New QDcNodeMeta("QDbInfoProvider-Filters")
    ''' <summary>
    ''' The constructor later overwrites the text of the all-filters list with the group text.
    ''' </summary>
    Private mFilterRecent As New QDcElementMeta(Me, QDeInfoObjectType.FilterRecent, "QDbInfoProvider-RecentFilter")
    Private mFilterAll As New QDcElementMeta(Me, QDeInfoObjectType.FilterAll, "QDbInfoProvider-AllFilter")

    ''' <summary>
    ''' Shared by all providers, unlike the other collections, which belong to each instance.
    ''' </summary>
    Shared msHierarchies As New QDcHierarchyMeta("QDbInfoProvider-Hierarchies")
    ''' <summary>
    ''' A provider built with the parameterless constructor, so it has display texts and empty lists
    ''' but no name and no loaded data.
    ''' </summary>
    Public Shared ReadOnly Empty As New QDbInfoProvider

#End Region
    '//--------------------------------------------------------------------------------
    '// Constructor
    '//--------------------------------------------------------------------------------
#Region "Constructor"

    ''' <summary>
    ''' Builds only the display skeleton: texts from the text pool with English fallbacks, grouping
    ''' of the lists under node collections, and expander flags. No server data is read here.
    ''' </summary>
    Sub New()
        pIconId = QDgConstants.IconId.InfoProvider

        Text.Value = QDgGlobal.TextPool("020", "InfoProvider")

        mSheets.Add(mSheetsRecent)
        mSheets.Add(mSheetsOneDimension)
        mSheets.Add(mSheetsTwoDimension)
        mSheets.Text = QDgGlobal.TextPool("077", "Sheets")
        mSheetsRecent.Text = QDgGlobal.TextPool("078", "Recent sheets")
        mSheetsOneDimension.Text = QDgGlobal.TextPool("079", "With one structure")
        mSheetsTwoDimension.Text = QDgGlobal.TextPool("080", "With two structures")
        mSheetsRecent.Expander = True
        mSheetsOneDimension.Expander = True
        mSheetsTwoDimension.Expander = True
        'filter
        mFilters.Add(mFilterRecent)
        mFilters.Add(mFilterAll)
        mFilters.Text = QDgGlobal.TextPool("081", "Filter")
        mFilterRecent.Text = QDgGlobal.TextPool("082", "Recent filter")
        mFilterAll.Text = QDgGlobal.TextPool("083", "All available filter")
        mFilterRecent.Expander = True
        mFilterAll.Expander = True
        ' Replaces the text set a few lines above, so the all-filters list shows the same caption
        ' as its parent group.
        mFilterAll.Text = mFilters.Text
        ' structures 
        mStructures.Add(mStructuresKeyfigure)
        mStructures.Add(mStructuresNormal)
        mStructures.Text = QDgGlobal.TextPool("064", "Structures")
        mStructuresRecent.Text = QDgGlobal.TextPool("065", "Recent structures")
        mStructuresKeyfigure.Text = QDgGlobal.TextPool("066", "With key figures")
        mStructuresNormal.Text = QDgGlobal.TextPool("067", "Without key figures")
        mStructuresRecent.Expander = True
        mStructuresKeyfigure.Expander = True
        mStructuresNormal.Expander = True
        ' others
        mKeyFigures.Text = QDgGlobal.TextPool("068", "Keyfigures")
        mRestrictedKeyfigures.Text = QDgGlobal.TextPool("069", "Restricted key figures")
        mCalculatedKeyfigures.Text = QDgGlobal.TextPool("070", "Calculated key figures")

        mRestrictedKeyfigures.Expander = True
        mCalculatedKeyfigures.Expander = True

        mDimensions.Text = QDgGlobal.TextPool("071", "Dimensions")

    End Sub

    ''' <summary>
    ''' Returns the registered provider with this name, or creates a new one without loading it. A
    ''' whitespace-only name throws; a Nothing name fails at Trim with a NullReferenceException.
    ''' </summary>
    Public Shared Function Create(ByVal iInfoProviderName As String) As QDbInfoProvider

        If iInfoProviderName.Trim() = "" Then
            Throw New QDxExceptionBase("No InfoProviderName")
        End If

        ' A Nothing result counts as not registered.
        Dim lInfoProvider As QDbInfoProvider = QDgGlobal.InfoProviders.Item(iInfoProviderName)


        If lInfoProvider Is Nothing Then
            lInfoProvider = New QDbInfoProvider
            lInfoProvider._Name = iInfoProviderName
            ' The collection is cleared before the new provider is added. For example, if "A" is
            ' registered and "B" is requested, the collection afterwards holds only "B".
            QDgGlobal.InfoProviders.Clear()
            QDgGlobal.InfoProviders.Add(lInfoProvider)
        End If

        Return lInfoProvider

    End Function

    ''' <summary>
    ''' Same as Create, but when iLoadOnDemand is True it also loads the provider if it is not
    ''' loaded yet or ForceLoad is set.
    ''' </summary>
    Public Shared Function Create(ByVal iInfoProviderName As String, ByVal iLoadOnDemand As Boolean) As QDbInfoProvider

        ' Redisplay stays blocked during lookup and load. The Finally block releases it even when
        ' Create throws for an empty name or Load raises an error.
        QDbViewManager.RedisplayBlock()

        Dim lInfoProvider As QDbInfoProvider = Nothing
        Try
            lInfoProvider = QDbInfoProvider.Create(iInfoProviderName)

            If iLoadOnDemand Then
                ' Example: an already loaded provider with ForceLoad False is returned unchanged.
                ' With ForceLoad True it is loaded again, and Load clears the flag if it succeeds.
                If msForceLoad OrElse Not lInfoProvider.IsLoaded Then
                    lInfoProvider.Load()
                End If
            End If
        Finally
            QDbViewManager.RedisplayUnblock()
        End Try

        Return lInfoProvider

    End Function


    Public Function CreateInfoObject(ByVal isInfoObject As RSZ_X_COBPRO) As QDbInfoObject
        ' Turns a server row into an info object from its name (IOBJNM) and its type code
        ' (IOBJTP), converted by QDgEnum.
        Return CreateInfoObject(isInfoObject.IOBJNM, QDgEnum.ToInfoObjectType(isInfoObject.IOBJTP))
    End Function

    Public Function CreateInfoObject(ByVal iInfoObjectName As String, ByVal iInfoObjectType As QDeInfoObjectType) As QDbInfoObject
        Return QDbInfoObject.Create(iInfoObjectName, iInfoObjectType)
    End Function

#End Region
    '//--------------------------------------------------------------------------------
    '// Properties
    '//--------------------------------------------------------------------------------
#Region "Properties"



    Public Shared ReadOnly Property CurrentInfoProvider() As QDbInfoProvider
        Get
            Return msCurrentInfoProvider
        End Get
    End Property

    Public ReadOnly Property CalculatedExist() As Boolean
        Get
            ' True either from the server flag set in Load or because calculated key figures have
            ' already been fetched. Either one is enough to show the key-figure group.
            CalculatedExist = mCalculatedExist OrElse Me.CalculatedKeyfigures.Count > 0
        End Get
    End Property

    Public ReadOnly Property RestrictedExist() As Boolean
        Get
            RestrictedExist = mRestrictedExist OrElse mRestrictedKeyfigures.Count > 0
        End Get
    End Property

    Public ReadOnly Property StructuresExist() As Boolean
        Get
            ' The recent list is not counted, so a structure present only in mStructuresRecent
            ' does not make this True.
            StructuresExist = mStructuresExist OrElse mStructuresNormal.Count > 0 OrElse mStructuresKeyfigure.Count > 0
        End Get
    End Property

    Public ReadOnly Property SheetsExist() As Boolean
        Get
            ' Even with sheets present this stays False unless the capability check allows sheets.
            ' For example, two one-structure sheets without IsWithSheets still give False.
            SheetsExist = (mSheetsExist OrElse Me.mSheetsOneDimension.Count > 0 OrElse Me.mSheetsTwoDimension.Count > 0) AndAlso QDgCapabilities.IsWithSheets()
        End Get
    End Property

    Public ReadOnly Property FilterExist() As Boolean
        Get
            ' Only mFilterAll is counted, not the recent list, and the whole result also needs
            ' IsApolloBeta.
            FilterExist = (mFilterExist OrElse Me.mFilterAll.Count > 0) AndAlso QDgCapabilities.IsApolloBeta()
        End Get
    End Property

    ''' <summary>
    ''' The Select has no Case Else, so any filter value other than All or InDimensions returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property InfoObjects(Optional ByVal iFilter As QDeInfoObjectFilter = QDeInfoObjectFilter.All) As QDcInfoObject
        Get
            Dim lCollection As QDcInfoObject = Nothing

            Select Case iFilter
                Case QDeInfoObjectFilter.All
                    lCollection = mInfoObjects
                Case QDeInfoObjectFilter.InDimensions
                    lCollection = mInfoObjectsInDimensions
            End Select

            Return lCollection
        End Get
    End Property

    Public ReadOnly Property Dimensions() As QDcDimensionMeta
        Get
            Return mDimensions
        End Get
    End Property

    Public Shared ReadOnly Property Hierarchies() As QDcHierarchyMeta
        Get
            Return msHierarchies
        End Get
    End Property

    Public ReadOnly Property IsLoaded() As Boolean
        Get
            IsLoaded = mIsLoaded
        End Get
    End Property

    Public ReadOnly Property KeyFigures() As QDcKeyFigure
        Get
            Return mKeyFigures
        End Get
    End Property

    Public ReadOnly Property CalculatedKeyfigures() As QDcElementMetaHierarchy
        Get
            Return mCalculatedKeyfigures
        End Get
    End Property

    Public ReadOnly Property RestrictedKeyfigures() As QDcElementMetaHierarchy
        Get
            Return mRestrictedKeyfigures
        End Get
    End Property

    Public ReadOnly Property InputAllowed() As Boolean
        Get
            InputAllowed = mInputAllowed
        End Get
    End Property


    ''' <summary>
    ''' Read by the loading Create overload. Load resets it to False after success.
    ''' </summary>
    Public Shared Property ForceLoad() As Boolean
        Get
            Return msForceLoad
        End Get
        Set(ByVal Value As Boolean)
            msForceLoad = Value
        End Set
    End Property

    '//--------------------------------------------------------------------------------
    '// Methods (Public)
    '//--------------------------------------------------------------------------------
#End Region
#Region "Methods (Public)"

    ''' <summary>
    ''' Fetches the provider's metadata in one remote call and rebuilds info objects, key figures
    ''' and dimensions. It then empties every element list for lazy refetching and publishes the
    ''' instance as current. If the message check fails, nothing is changed.
    ''' </summary>
    Public Sub Load()
        Dim lRecentStructures As RSZ_X_COBPROTable = Nothing
        Dim lDimensionCharacteristics As RSZ_X_IOBJ_CMPTable = Nothing
        Dim lDimensions As RSZ_X_DIMETTable = Nothing
        Dim lHierarchy As RSZ_X_IOBJ_HIETable = Nothing
        Dim lInfoProviderCapabilities As New RSZ_X_INFOPROV_CAPABILITIES

        QDgDebug.WriteTime("FunctionModule InfoObjectsGet")

        Dim lInfoObjects As QDbInfoObject
        Dim lInfoObjectsForNode As QDbInfoObject
        Dim lDimension As QDbDimensionMeta
        Dim lReturncode As Integer
        Dim lRaisedException As Communication.BExRfcException = Nothing
        Dim lMessagesExist As Boolean

        Try
            ' Name and Text go to the server; the flags and tables after them are filled by the
            ' call.
            CommunicationFactory.RZX0.rszxInfoObjectsGet(Name.Value, _
                                                         Text.Value, _
                                                         mCalculatedExist, _
                                                         mRestrictedExist, _
                                                         mStructuresExist, _
                                                         lInfoProviderCapabilities, _
                                                         lRecentStructures, _
                                                         lDimensionCharacteristics, _
                                                         lDimensions, _
                                                         lHierarchy, _
                                                         lReturncode)
        Catch ex As Communication.BExRfcException
            ' The exception is kept so that GetServerError below can report it together with the
            ' return code.
            lRaisedException = ex
            ' Forces a code other than 1, so the failure goes through the server-error branch.
            lReturncode = 20000
        End Try

        lMessagesExist = False
        ' Code 1 reads messages of type "E". Every other code is handed to GetServerError. The
        ' result decides whether the metadata is applied.
        If lReturncode = 1 Then
            lMessagesExist = QDbMessageManager.GetMessages("E")
        Else
            lMessagesExist = QDbMessageManager.GetServerError(lReturncode, lRaisedException, 1, "")
        End If

        If Not lMessagesExist Then

            ' On the failure branch the debugger stops only when one is attached. Collections,
            ' IsLoaded and the current provider stay as they were.
            If Debugger.IsAttached Then
                Debugger.Break()
            End If

        Else



            ' These three values are taken from the capabilities record only after the message
            ' check has passed.
            mSheetsExist = QDgEnum.ToBoolean(lInfoProviderCapabilities.SHEET_EXIST)
            mFilterExist = QDgEnum.ToBoolean(lInfoProviderCapabilities.FILTER_EXIST)
            mInputAllowed = QDgEnum.ToBoolean(lInfoProviderCapabilities.INPUT_ALLOWED)

            QDgDebug.WriteTime()
            QDgDebug.WriteTime("Instancing InfoObjects")

            ' Cleared before rebuilding so that a reload does not add duplicates to the lists from
            ' an earlier Load.
            mInfoObjects.Clear()
            mInfoObjectsInDimensions.Clear()
            mKeyFigures.Clear()

            '// Instantiate all InfoObjects
            Dim lRecentStructure As RSZ_X_COBPRO
            ' First pass: every row becomes an info object, and key figures are also listed in
            ' mKeyFigures. Attributes are filled in a second pass, once all rows exist.
            For Each lRecentStructure In lRecentStructures
                lInfoObjectsForNode = CreateInfoObject(lRecentStructure)
                mInfoObjects.Add(lInfoObjectsForNode, False)
                If TypeOf lInfoObjectsForNode Is QDbKeyFigure Then
                    mKeyFigures.Add(CType(lInfoObjectsForNode, QDbKeyFigure))
                End If
            Next lRecentStructure

            '// Load attributes for all InfoObjects
            For Each lRecentStructure In lRecentStructures
                ' FromTable receives the object's own row together with the whole characteristic
                ' table.
                mInfoObjects.Item(lRecentStructure.IOBJNM).FromTable(lRecentStructure, lDimensionCharacteristics)
            Next lRecentStructure

            '// Dimensions
            Dim lDimensionsentry As RSZ_X_DIMET
            mDimensions.Clear()
            For Each lDimensionsentry In lDimensions
                ' Each dimension gets its technical name and its long text.
                lDimension = New QDbDimensionMeta(lDimensionsentry.DIMENSION, lDimensionsentry.TXTLG)
                mDimensions.Add(lDimension)
            Next lDimensionsentry

            '// Add characteristics to dimensions
            For Each lRecentStructure In lRecentStructures
                ' Rows with no dimension are skipped. Among the rest, only characteristics are
                ' attached, so key figures never appear under a dimension.
                If lRecentStructure.DIMENSION <> "" Then
                    lInfoObjects = mInfoObjects.Item(lRecentStructure.IOBJNM)
                    If TypeOf lInfoObjects Is QDbCharacteristic Then
                        lDimension = mDimensions.Item(lRecentStructure.DIMENSION)
                        ' A dimension that is not in the dimension table is created from its name
                        ' alone, so the characteristic still has a parent.
                        If lDimension Is Nothing Then
                            lDimension = New QDbDimensionMeta(lRecentStructure.DIMENSION)
                            mDimensions.Add(lDimension)
                        End If
                        lDimension.Characteristics.Add(CType(lInfoObjects, QDbCharacteristic))
                        mInfoObjectsInDimensions.Add(lInfoObjects, False)
                    End If
                End If
            Next lRecentStructure

            '// Clear all collections
            mStructuresNormal.Clear()
            ' These lists are only emptied here. Their contents are fetched on demand through
            ' GetStructures, GetSelectionObjects and GetValues.
            mStructuresKeyfigure.Clear()
            mStructuresRecent.Clear()
            mCalculatedKeyfigures.Clear()
            mRestrictedKeyfigures.Clear()
            mFilterAll.Clear()
            mFilterRecent.Clear()
            mSheetsOneDimension.Clear()
            mSheetsTwoDimension.Clear()
            mSheetsRecent.Clear()

            ' Without IsApolloBeta, key figures come only from the instancing pass, and the
            ' restricted and calculated lists stay empty after Load.
            If QDgCapabilities.IsApolloBeta Then
                mKeyFigures.FromTable(lHierarchy)
                ' These flags now hold whatever the remote call left in them, so each hierarchy
                ' list is filled only when the server reports such objects.
                If mRestrictedExist Then
                    mRestrictedKeyfigures.FromTable(lHierarchy)
                End If
                If mCalculatedExist Then
                    mCalculatedKeyfigures.FromTable(lHierarchy)
                End If
            End If

            ' Runs after all collections are rebuilt, so anything it sets up sees the new
            ' metadata.
            QDmMetaBase.OnInitializeMeta()

            ' These three assignments happen only on success. Together they make the provider
            ' loaded and current, and end any forced reload.
            mIsLoaded = True
            msCurrentInfoProvider = Me
            msForceLoad = False

        End If
        QDgDebug.WriteTime()


    End Sub

    ''' <summary>
    ''' Loads structures once and splits them between the key-figure list and the normal list. It
    ''' returns False when nothing was loaded, including when it was skipped because a list is
    ''' already loaded and iReload is False.
    ''' </summary>
    Public Function GetStructures(ByVal iReload As Boolean) As Boolean
        Dim lStructuresForNode As QDcElement
        Dim lReturnValue As Boolean
        ' Either list being loaded is enough to skip the fetch. Example: after an earlier
        ' successful call, GetStructures(False) returns False without any server call.
        If iReload OrElse Not (mStructuresKeyfigure.Loaded OrElse mStructuresNormal.Loaded) Then
            lStructuresForNode = QDbStructure.Load(Me)
            If Not lStructuresForNode Is Nothing Then
                lReturnValue = mStructuresKeyfigure.GetStructures(lStructuresForNode, True, iReload)
                ' Uses And, not AndAlso, so the normal list is still filled even if the key-figure
                ' list reports failure.
                lReturnValue = lReturnValue And mStructuresNormal.GetStructures(lStructuresForNode, False, iReload)
            End If
        End If

        Return lReturnValue
    End Function

    ''' <summary>
    ''' Fills mFilterAll once, or again when iReload is True. It returns True only when a filter
    ''' collection was actually received.
    ''' </summary>
    Public Function GetSelectionObjects(ByVal iReload As Boolean) As Boolean
        Dim lFiltersForNode As QDcElement
        Dim lReturnValue As Boolean
        If iReload OrElse Not mFilterAll.Loaded Then
            lFiltersForNode = QDbFilter.Load(Me)
            If Not lFiltersForNode Is Nothing Then
                ' Without a reload the list is not loaded yet, so adding to it cannot create
                ' duplicates from an earlier fetch.
                If iReload Then
                    mFilterAll.Clear()
                End If
                mFilterAll.AddRange(lFiltersForNode, True)
                ' The temporary collection is disposed after its items have been added to
                ' mFilterAll.
                lFiltersForNode.Dispose()
                mFilterAll.Loaded = True
                lReturnValue = True
            End If
        End If

        Return lReturnValue

    End Function

    ''' <summary>
    ''' Fetches the elements for one of this provider's lists, chosen by its InfoObjectType.
    ''' Structure lists merge through GetStructures; every other fetched collection is added to
    ''' iValuesCollection here. It returns True on a merge, on an offline recent list, or on a
    ''' successful structure split.
    ''' </summary>
    Public Function GetValues(ByVal iValuesCollection As QDcElementMeta, ByVal iReload As Boolean) As Boolean

        Dim lCollection As QDcElement = Nothing
        Dim lSuccess As Boolean
        Dim lLoadFromDatabase As Boolean = True

        ' structures in case of preapollo coupled
        If QDgCapabilities.IsPreApollo Then
            ' Under IsPreApollo, both structure list types are loaded together through
            ' GetStructures, and the Select below is skipped.
            If iValuesCollection.InfoObjectType = QDeInfoObjectType.StructuresKeyfigure OrElse _
                    iValuesCollection.InfoObjectType = QDeInfoObjectType.StructuresNonKeyfigure Then

                lLoadFromDatabase = False
                ' in PreApolo structures and filters are coupled
                lSuccess = GetStructures(iReload)
            End If
        End If

        If lLoadFromDatabase Then
            Select Case iValuesCollection.InfoObjectType

                Case QDeInfoObjectType.FilterRecent
                    ' In offline mode the recent lists are not fetched but still count as success,
                    ' and the collection keeps its current contents.
                    If QDgGlobal.IsOfflineMode Then
                        lSuccess = True
                        Exit Select
                    End If
                    lCollection = QDbFilter.Load(Me, iValuesCollection.InfoObjectType)

                Case QDeInfoObjectType.FilterAll
                    lCollection = QDbFilter.Load(Me, iValuesCollection.InfoObjectType)

                Case QDeInfoObjectType.StructuresRecent
                    If QDgGlobal.IsOfflineMode Then
                        lSuccess = True
                        Exit Select
                    End If
                    lCollection = QDbStructure.Load(Me, iValuesCollection.InfoObjectType)

                Case QDeInfoObjectType.StructuresKeyfigure
                    lCollection = QDbStructure.Load(Me, iValuesCollection.InfoObjectType)
                    ' The structure cases merge directly into their own list and set lCollection
                    ' to Nothing, so the generic merge below does not add them a second time.
                    If Not lCollection Is Nothing Then
                        lSuccess = mStructuresKeyfigure.GetStructures(lCollection, True, iReload)
                        lCollection.Dispose()
                        lCollection = Nothing
                    End If

                Case QDeInfoObjectType.StructuresNonKeyfigure
                    lCollection = QDbStructure.Load(Me, iValuesCollection.InfoObjectType)
                    If Not lCollection Is Nothing Then
                        lSuccess = mStructuresNormal.GetStructures(lCollection, False, iReload)
                        lCollection.Dispose()
                        lCollection = Nothing
                    End If


                Case QDeInfoObjectType.CalculatedKeyFigures
                    lCollection = QDbCalculatedKeyfigure.Load(Me)

                Case QDeInfoObjectType.RestrictedKeyFigures
                    lCollection = QDbRestrictedKeyfigure.Load(Me)

            End Select
        End If

        ' Also reached for FilterAll, calculated and restricted key figures. On a reload the
        ' target is emptied first, so it is replaced rather than extended.
        If Not lCollection Is Nothing Then
            If iReload Then
                iValuesCollection.Clear()
            End If
            iValuesCollection.AddRange(lCollection, True)
            lSuccess = True
            lCollection.Dispose()
        End If

        Return lSuccess

    End Function

    ''' <summary>
    ''' Sends a saved element to the right place: structures and filters to the recent lists, and
    ''' variables to their characteristic. Any other type falls through to the end of the function
    ''' and returns the default False.
    ''' </summary>
    Public Function AddElement(ByVal iElement As QDbElement) As Boolean

        If TypeOf iElement Is QDbStructure Then
            Return AddStructure(CType(iElement, QDbStructure))
        ElseIf TypeOf iElement Is QDbFilter Then
            Return AddFilter(CType(iElement, QDbFilter))
        ElseIf TypeOf iElement Is QDbVariable Then
            Dim lVariable As QDbVariable = CType(iElement, QDbVariable)
            Return lVariable.Characteristic.VariableAdd(lVariable)
        Else
            ' The debug failure is raised only for unsupported elements that are not Reusable.
            If Not iElement.Reusable Then
                com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- Element type is not supported", "")
            End If

        End If

    End Function

    ''' <summary>
    ''' Moves the structure to the front of the recent list and into the typed list that matches
    ''' IsKeyfigure. BeginInit and EndInit surround all the changes.
    ''' </summary>
    Private Function AddStructure(ByVal iStructure As QDbStructure) As Boolean
        mStructuresRecent.BeginInit()
        mStructuresNormal.BeginInit()
        mStructuresKeyfigure.BeginInit()
        ' remove existing entry
        If mStructuresRecent.Contains(iStructure) Then
            mStructuresRecent.Remove(iStructure)
        End If

        mStructuresRecent.Insert(0, iStructure)

        ' Checked before the typed lists receive the structure. If no structure existed yet, a
        ' redisplay is requested so the structures group can appear.
        If Not StructuresExist Then
            OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
        End If

        If iStructure.IsKeyfigure Then
            If Not mStructuresKeyfigure.Contains(iStructure) Then
                mStructuresKeyfigure.Insert(0, iStructure)
            End If
            If mStructuresNormal.Contains(iStructure) Then
                mStructuresNormal.Remove(iStructure)
            End If
        Else
            'normal
            If Not mStructuresNormal.Contains(iStructure) Then
                mStructuresNormal.Insert(0, iStructure)
            End If
            If mStructuresKeyfigure.Contains(iStructure) Then
                mStructuresKeyfigure.Remove(iStructure)
            End If
        End If

        mStructuresRecent.EndInit()
        mStructuresNormal.EndInit()
        mStructuresKeyfigure.EndInit()

        Return True
    End Function

    ''' <summary>
    ''' Works like AddStructure for filters: the filter moves to the front of the recent list and is
    ''' added to mFilterAll if it is not there yet.
    ''' </summary>
    Private Function AddFilter(ByVal iFilter As QDbFilter) As Boolean
        mFilterRecent.BeginInit()
        mFilterAll.BeginInit()
        ' remove existing entry
        If mFilterRecent.Contains(iFilter) Then
            mFilterRecent.Remove(iFilter)
        End If

        mFilterRecent.Insert(0, iFilter)

        ' Checked before mFilterAll gets the filter, so the first filter added when none existed
        ' requests a redisplay. If IsApolloBeta is off, FilterExist stays False and every call
        ' requests one.
        If Not FilterExist Then
            OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
        End If

        If Not mFilterAll.Contains(iFilter) Then
            mFilterAll.Insert(0, iFilter)
        End If

        mFilterAll.EndInit()
        mFilterRecent.EndInit()
        Return True
    End Function


    ''' <summary>
    ''' Appends to cElements the dimension contents and every element list except the recent ones.
    ''' It also appends the formula and text variables from QDmMetaBase. Nothing is fetched; lists
    ''' that have not been loaded add nothing.
    ''' </summary>
    Public Sub GetElementsDeep(ByVal cElements As QDcElement)
        Dim lDimension As QDbDimensionMeta

        '//-- InfoObjects in Dimensions
        For Each lDimension In mDimensions
            ' Each dimension adds its own elements recursively.
            lDimension.GetElementsDeep(cElements)
        Next lDimension

        '// Calculated Keyfigures
        cElements.AddRange(CType(CalculatedKeyfigures, QDcElement), True)
        '// Restricted Keyfigures
        cElements.AddRange(CType(RestrictedKeyfigures, QDcElement), True)
        '// Normal structures
        cElements.AddRange(CType(mStructuresNormal, QDcElement), True)
        '// Keyfigure structures
        cElements.AddRange(CType(mStructuresKeyfigure, QDcElement), True)
        '// All filter
        cElements.AddRange(CType(mFilterAll, QDcElement), True)
        '// Sheets
        cElements.AddRange(CType(mSheetsOneDimension, QDcElement), True)
        cElements.AddRange(CType(mSheetsTwoDimension, QDcElement), True)

        ' These shared variable lists are included even though they are not owned by this
        ' provider.
        cElements.AddRange(CType(QDmMetaBase.MetaFormula.Variables, QDcElement), True)
        cElements.AddRange(CType(QDmMetaBase.MetaText.Variables, QDcElement), True)

    End Sub

#End Region
#Region "Properties (Overrides)"
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the object-name description is replaced; every other description type comes
            ' from the base class.
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("166", "InfoProvider")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

#End Region
#Region "Methods (Public) (Display)"

    Public Overridable Overloads Function ToDisplay() As IQDView

        ' Builds a root view for the InfoProvider area and then fills it through the
        ' ToDisplay(view, context) overload.
        Dim lDisplayContext As New QDbDisplayContext(QDeAreaType.InfoProvider)
        ToDisplay = ToDisplayViewGet(lDisplayContext, "")
        ToDisplay(ToDisplay, lDisplayContext)

    End Function

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As com.sap.bi.et.QueryDesigner.QDbDisplayContext) As QDeToDisplayResult

        ' Extra formatting is applied only when the base class decides to display the header.
        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)

        If ToDisplayHeader = QDeToDisplayResult.Display Then
            cView.Bold = True
            cView.Expanded = True
            ' The header text combines the technical name and the text according to the global
            ' presentation setting.
            cView.Text = QDgGlobal.GetDisplayText(Name.Value, Text.Value, QDgGlobal.TechnicalNamePresentation)
        End If

    End Function

    ''' <summary>
    ''' Adds up to five child nodes in a fixed order and tags each with its position. Sheets,
    ''' structures and filters appear only in the InfoProvider area. Key figures also appear in the
    ''' key-figure selection and formula operand areas. Dimensions appear everywhere except formula
    ''' operands.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As com.sap.bi.et.QueryDesigner.QDbDisplayContext) As QDeToDisplayResult
        Dim lSheetMetaNode As IQDView
        Dim lStructureMeta As IQDView
        Dim lKeyFigureMeta As IQDView
        Dim lFilterMeta As IQDView
        Dim lDimensionMeta As IQDView
        Dim lCurrentArea As QDeAreaType

        lCurrentArea = iDisplayContext.AreaType
        ' Dependencies are cleared first so that repeated display does not build up stale ones.
        cView.Deps.Clear()

        '//----------------------------------------------------------------------------
        '// Sheets
        '//----------------------------------------------------------------------------
        If lCurrentArea = QDeAreaType.InfoProvider AndAlso Me.SheetsExist Then
            ' Uses the mSheets group node, so all three sheet lists appear beneath it.
            lSheetMetaNode = mSheets.ToDisplay(iDisplayContext)
            CType(lSheetMetaNode, QDbViewNode).Tag = "1" ' 1st entry
            cView.Add(lSheetMetaNode, -1)
        End If

        '//----------------------------------------------------------------------------
        '// Structures
        '//----------------------------------------------------------------------------
        If lCurrentArea = QDeAreaType.InfoProvider AndAlso StructuresExist Then
            lStructureMeta = mStructures.ToDisplay(iDisplayContext)
            CType(lStructureMeta, QDbViewNode).Tag = "2" ' 2nd entry
            cView.Add(lStructureMeta, -1)
        End If

        '//----------------------------------------------------------------------------
        '// FilterAll
        '//----------------------------------------------------------------------------
        If lCurrentArea = QDeAreaType.InfoProvider AndAlso FilterExist Then
            ' Filters have no group node here; the all-filters list is shown directly as a
            ' top-level node, in bold.
            lFilterMeta = mFilterAll.ToDisplay(iDisplayContext)
            CType(lFilterMeta, QDbViewNode).Tag = "3"
            lFilterMeta.Bold = True
            cView.Add(lFilterMeta, -1)
        End If

        '//----------------------------------------------------------------------------
        '// KeyFigures
        '//----------------------------------------------------------------------------
        '// Calculate: Display KeyFigures?
        If (mKeyFigures.Count > 0 OrElse _
                Me.RestrictedExist OrElse _
                Me.CalculatedExist) _
                AndAlso (lCurrentArea = QDeAreaType.InfoProvider OrElse _
                          lCurrentArea = QDeAreaType.SelectionInfoProviderKeyfigure OrElse _
                          lCurrentArea = QDeAreaType.FormulaOperands) _
                Then
            ' The key-figure node is shown even with no plain key figures, as long as restricted
            ' or calculated ones are reported.
            lKeyFigureMeta = mKeyFigures.ToDisplay(iDisplayContext)
            lKeyFigureMeta.Expanded = True
            CType(lKeyFigureMeta, QDbViewNode).Tag = "4" ' 4th entry
            cView.Add(lKeyFigureMeta, -1)
        End If
        '//----------------------------------------------------------------------------
        '// Dimensions
        '//----------------------------------------------------------------------------
        If mDimensions.Count > 0 AndAlso lCurrentArea <> QDeAreaType.FormulaOperands Then
            ' Dimensions are expanded by default.
            lDimensionMeta = mDimensions.ToDisplay(iDisplayContext)
            lDimensionMeta.Expanded = True
            CType(lDimensionMeta, QDbViewNode).Tag = "5" ' 5th entry
            cView.Add(lDimensionMeta, -1)
        End If

        Return QDeToDisplayResult.Display

    End Function


    ''' <summary>
    ''' Collapse is refused first; the base class then runs with the same result and may change it
    ''' further.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)


        Select Case iCommand.Name

            Case "Collapse"
                QDgGlobal.ToCommandAllowed(False, cResult)

        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub


#End Region
    '//--------------------------------------------------------------------------------
    '// Methods (Shared) (Selftest)
    '//--------------------------------------------------------------------------------
#Region "Methods (Shared) (Selftest)"
    ''' <summary>
    ''' Creates a provider with a fixed name, without loading it, and writes its protocol. It
    ''' returns False if the protocol contains a failure or any exception occurs; the summary line
    ''' is always written.
    ''' </summary>
    Public Shared Function SelfTest(ByVal cProtocol As QDbProtocolWriter) As Boolean


        SelfTest = True
        ' Pushed before the try and popped in Finally, so the error state is restored even when an
        ' exception is written.
        cProtocol.PushErrorState()

        cProtocol.WriteLine(QDeProtocolEntryType.TestClass, "*** QDbInfoProvider ***")

        Try
            QDgDebug.AutomaticTestInit("QDbInfoProvider", True)

            '//----------------------------------------------------------------------------
            '// Create a saved InfoProvider
            '//----------------------------------------------------------------------------
            cProtocol.WriteLine(QDeProtocolEntryType.TestMethod, "Creation of an InfoProvider")
            ' Create throws only for an empty name, so with this fixed name the Nothing branch
            ' does not occur. If a provider of another name is registered, it is replaced.
            Dim lInfoProvider As QDbInfoProvider = Create("0D_DX_M01")

            If lInfoProvider Is Nothing Then
                cProtocol.WriteLine(QDeProtocolEntryType.Failed, "Could not create InfoProvider (QDbInfoProvider::New)")
            Else
                lInfoProvider.DebugProtocol(cProtocol)
            End If

            If cProtocol.ContainsFailed Then
                SelfTest = False
            End If

        Catch ex As Exception
            cProtocol.WriteException(ex)
            SelfTest = False
        Finally
            cProtocol.PopErrorState()
        End Try

        Dim lResultText As String
        If SelfTest Then
            lResultText = "was successful"
        Else
            lResultText = "failed"
        End If
        cProtocol.WriteLine(QDeProtocolEntryType.TestSummary, String.Format("Test of {0} {1}!", "QDbInfoProvider", lResultText))

    End Function

#End Region
#Region "Methods (Public) (ProtocolOutput)"
    ''' <summary>
    ''' Writes the provider header, then structures grouped by list, then key figures, then
    ''' dimensions, each indented one level. Filters and sheets are not written.
    ''' </summary>
    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        cProtocol.IsHierarchy = True
        cProtocol.WriteLine("InfoProvider: " & Name.Value & "  [" & Text.ValueResolved & "]")
        cProtocol.Indent()

        '// Structures
        Dim lMetaNode As QDcElementMeta
        If StructuresExist Then
            cProtocol.WriteLine("Structures")
            cProtocol.Indent()
            ' Walks the lists held in mStructures, so the recent list is not written.
            For Each lMetaNode In mStructures
                cProtocol.WriteLine(lMetaNode.Text)
                cProtocol.Indent()
                For Each lStructure As QDbStructure In lMetaNode
                    lStructure.DebugProtocol(cProtocol)
                Next lStructure
                cProtocol.Unindent()
            Next lMetaNode
            cProtocol.Unindent()
        End If

        '// KeyFigures
        If mKeyFigures.Count > 0 Then
            cProtocol.WriteLine("KeyFigures")
            cProtocol.Indent()
            For Each lKeyFigure As QDbKeyFigure In mKeyFigures
                lKeyFigure.DebugProtocol(cProtocol)
            Next lKeyFigure
            cProtocol.Unindent()
        End If

        '// dimension
        If mDimensions.Count > 0 Then
            cProtocol.WriteLine("Dimensions")
            cProtocol.Indent()
            For Each lDimension As QDbDimensionMeta In mDimensions
                lDimension.DebugProtocol(cProtocol)
            Next lDimension
            cProtocol.Unindent()
        End If
    End Sub

    ''' <summary>
    ''' The parent node is passed on to DebugProtocol as protocol output.
    ''' </summary>
    Public Overrides Sub DebugTreeNode(ByVal iParent As QDbProtocolNode)
        DebugProtocol(CType(iParent, IQDProtocolOutput))
    End Sub


#End Region


End Class

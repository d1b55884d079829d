' Holds the display settings of one hierarchy of a characteristic (text, expand level, child
' position, suppression flags, disaggregation) and caches each instance in
' QDbInfoProvider.Hierarchies under a key built by GetKey from characteristic name, hierarchy
' name, version and date-to. Both Create overloads look the key up first and build a new object
' only on a miss: one fills it from an RSZ_X_HIER_INFO row that was already read, the other calls
' the hierarchy-properties RFC and fills it from the first result row. FromTable copies the
' backend fields into the QDp property wrappers, marks the hierarchy as existing and sets
' disaggregation to "0". A shared Empty instance carries the defaults for a hierarchy not yet
' chosen.
Option Strict On
Option Explicit On 

Imports System.Runtime.CompilerServices
Imports com.sap.bi.nw.BexGenerate

#Region "Class: QDbHierarchyMeta"
Friend Class QDbHierarchyMeta
    Implements IQDCollectionEntry
    ''' <summary>
    ''' New is private, so instances come only from Create or the shared constructor, and each one
    ''' built by Create is registered in the cache.
    ''' </summary>
    Private Sub New()

    End Sub 'New

    ''' <summary>
    ''' The key is built from the same structure that FromTable later reads, so a hierarchy
    ''' delivered twice by the backend resolves to one cached instance. On a hit the passed
    ''' structure is ignored and the cached values are kept.
    ''' </summary>
    Public Shared Function Create(ByVal isHierInfo As com.sap.bi.et.Communication.RZX0.RSZ_X_HIER_INFO) As QDbHierarchyMeta

        '-----------------------------------------------------
        ', --------------------- input data ---------------- \
        ', IsHierInfo -- data structur filled from backend RSZ_X_HIER_INFO_GET
        ', --------------------- output data ---------------- \
        ',  
        ', --------------------- output means --------------- \
        ', New instance of QDbHierarchyMeta
        ', --------------------- attention ----------------- \
        ', 
        '---------------------------------------------------

        Dim lKey As String
        Dim lQDbMeasure As QDbHierarchyMeta = Nothing 'keep comiler quiet

        lKey = GetKey(isHierInfo.IOBJNM, isHierInfo.HIENM, isHierInfo.VERSION, isHierInfo.DATETO)

        If QDbInfoProvider.Hierarchies.Contains(lKey) Then 'if the meta data for this measure was already requested, use it
            lQDbMeasure = QDbInfoProvider.Hierarchies.Item(lKey)
        Else
            lQDbMeasure = New QDbHierarchyMeta
            ' The object is filled before Add, so other callers that find it in the cache already
            ' see its name, version and date.
            lQDbMeasure.FromTable(isHierInfo)
            Call QDbInfoProvider.Hierarchies.Add(lQDbMeasure)
        End If
        Return lQDbMeasure
    End Function 'Create ( 1 )

    ''' <summary>
    ''' Looks the hierarchy up by the caller's values and, on a miss, asks the backend for its
    ''' properties. Returns Nothing when GetServerError returns False for the call, and in that case
    ''' nothing is cached, so a later call with the same values asks the backend again.
    ''' </summary>
    Public Shared Function Create(ByVal iCharacteristic As QDbCharacteristic, _
                                  ByVal iName As String, _
                                  ByVal iVersion As String, _
                                  ByVal iDateTo As String) As QDbHierarchyMeta

        '-----------------------------------------------------
        ', --------------------- input data ---------------- \
        ', iCharacteristic -- meta data of characteristic
        ', iName
        ', iVersion
        ', iDateTo
        ', --------------------- output data ---------------- \
        ',  
        ', --------------------- output means --------------- \
        ', New instance of QDbHierarchyMeta
        ', --------------------- attention ----------------- \
        ', 
        '---------------------------------------------------

        Dim lRFCInput As New com.sap.bi.et.Communication.RZX0.RSZX_IPAR_HIER_PROP_GETTable
        Dim lRFCOutput As New com.sap.bi.et.Communication.RZX0.RSZX_EPAR_HIER_PROP_GETTable
        Dim lReturnCode As Integer
        Dim lDateTo As String
        Dim lKey As String
        Dim lIPar As New com.sap.bi.et.Communication.RZX0.RSZX_IPAR_HIER_PROP_GET
        Dim lEPar As New com.sap.bi.et.Communication.RZX0.RSZX_EPAR_HIER_PROP_GET

        Dim lQDbHierarchy As QDbHierarchyMeta = Nothing 'keep compiler quiet
        Dim lRFCException As com.sap.bi.et.Communication.BExRfcException = Nothing

        lDateTo = iDateTo
        ' The key uses iDateTo exactly as passed, even when empty, and the new object stores the
        ' same iDateTo, so its Key matches this lookup. For example, characteristic CC, hierarchy
        ' H1, version A and an empty date give "CC#H1#A#".
        lKey = GetKey(iCharacteristic.Name.Value, iName, iVersion, iDateTo)

        If QDbInfoProvider.Hierarchies.Contains(lKey) Then 'if the meta data was already requested, use it
            lQDbHierarchy = QDbInfoProvider.Hierarchies.Item(lKey)
        Else
            lIPar.IOBJNM = iCharacteristic.Name.Value
            lIPar.HIENM = iName
            lIPar.VERSION = iVersion
            ' An empty date sends today's date in ABAP form in DATETO, while a given date goes
            ' unchanged into DATETO_EXT. The object still keeps the empty date, so the cache key
            ' does not depend on the day of the call.
            If lDateTo = "" Then
                lIPar.DATETO = QDgEnum.ToAbap(System.DateTime.Today)
            Else
                lIPar.DATETO_EXT = lDateTo
            End If
            lRFCInput.Add(lIPar)


            Try
                ' The RFC reads lRFCInput and fills lRFCOutput and lReturnCode.
                com.sap.bi.et.Communication.CommunicationFactory.RZX0.rszxHiernodePropGet(lRFCInput, lRFCOutput, lReturnCode)
            Catch e As com.sap.bi.et.Communication.BExRfcException
                ' The exception is not rethrown. It is kept, and a nonzero return code is set, so
                ' both reach GetServerError, which decides whether an object is built.
                lRFCException = e
                lReturnCode = 20000
            End Try

            'if the meta data causes an error we should not create a meta data object
            If QDbMessageManager.GetServerError(lReturnCode, lRFCException, QDbMessageManager.ServerMsgType.UNKNOWN, "") Then
                lQDbHierarchy = New QDbHierarchyMeta
                ' Identity fields come from the arguments, because FromTable for
                ' RSZX_EPAR_HIER_PROP_GET sets only text and display values. If the RFC returned
                ' no row, the object is cached with these fields alone and IsExisting stays False.
                With lQDbHierarchy
                    .mCharacteristic = iCharacteristic
                    .mName = iName
                    .mVersion = iVersion
                    .mDateTo = iDateTo
                    If lRFCOutput.Count > 0 Then
                        .FromTable(lRFCOutput.Item(0))
                    End If
                End With
                Call QDbInfoProvider.Hierarchies.Add(lQDbHierarchy)
            End If
        End If
        Return lQDbHierarchy
    End Function ' Create ( 2 )

    ''' <summary>
    ''' Returns the same shared Empty object on each call, not a copy, so a change made through it
    ''' is seen by every caller.
    ''' </summary>
    Public Function EmptyInstance() As QDbHierarchyMeta
        Return Empty
    End Function 'EmptyInstance

    ''' <summary>
    ''' Runs once before the type is first used and builds Empty with defaults: expand level "00",
    ''' child position "2" (the value HierarchyChildPositionDefault returns), parents-with-one-child
    ''' "0", rest line off, a postable-node setting the user may change, and disaggregation "0".
    ''' Empty is not added to QDbInfoProvider.Hierarchies.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbHierarchyMeta
        Empty.mText = QDgGlobal.TextPool("413", "<New hierarchy>")
        Empty.mExpandLevel.Value = "00"
        Empty.mSuppressParentsWithOneChild.Value = "0"
        Empty.mSuppressPostableNodes.Value = ""
        Empty.mSuppressPostableNodesChangeable = True
        Empty.mSuppressRestLine.Value = False
        Empty.mChildPosition.Value = "2"
        Empty.mHierarchyDisaggregation.Value = "0"
    End Sub 'New ( Shared )

    ''' <summary>
    ''' Sets every field, including the characteristic resolved by QDbCharacteristic.Create from
    ''' IOBJNM, and passes the backend codes through the AbapValue setters of the QDp wrappers.
    ''' </summary>
    Public Sub FromTable(ByVal isHierInfo As com.sap.bi.et.Communication.RZX0.RSZ_X_HIER_INFO)
        '-------------------------------------------------------------
        'fills up object from RFC structures
        '   arguments: 
        '       IsHierInfo -- data struct RSZ_X_HIER_INFO from backend, field HIERLVL
        '   return values:
        '       none
        '   exceptions:
        '       none
        '   remarks:
        '       needs to be called by external entity (QDbHierarchyMeta)
        '------------------------------------------------------------
        mCharacteristic = QDbCharacteristic.Create(isHierInfo.IOBJNM)
        mName = isHierInfo.HIENM
        mVersion = isHierInfo.VERSION
        mDateTo = isHierInfo.DATETO
        mText = isHierInfo.HIETXTLG
        mExpandLevel.AbapValue = isHierInfo.STRT_LVL
        mChildPosition.AbapValue = isHierInfo.HRY_NODE_POSIT
        mSuppressParentsWithOneChild.AbapValue = isHierInfo.SPOC
        mSuppressPostableNodes.AbapValue = isHierInfo.ALEAFNODSP
        ' ALEAFNODCH is stored inverted: when QDgEnum.ToBoolean reads it as True, the
        ' postable-node setting is reported as not changeable.
        mSuppressPostableNodesChangeable = Not QDgEnum.ToBoolean(isHierInfo.ALEAFNODCH)
        mSuppressRestLine.AbapValue = isHierInfo.NORESTNODES
        mIsExisting = True 'If the meta data could be read, the hierarchy exist
        mHierarchyDisaggregation.AbapValue = "0" 'Disaggregation property is needed later on, but wasn't read from the server
    End Sub 'FromTable ( 1 )

    ''' <summary>
    ''' Sets only text and display values. Characteristic, name, version and date must already be
    ''' set by the caller, as Create (2) does, since Key is derived from them. No rest-line value is
    ''' read here, so mSuppressRestLine keeps its initial value.
    ''' </summary>
    Public Sub FromTable(ByVal isHierInfo As com.sap.bi.et.Communication.RZX0.RSZX_EPAR_HIER_PROP_GET)
        '-------------------------------------------------------------
        'fills up object from RFC structures
        '   arguments: 
        '       IsHierInfo -- data struct RSZX_EPAR_HIER_PROP_GET from backend
        '   return values:
        '       none
        '   exceptions:
        '       none
        '   remarks:
        '       needs to be called by external entity (QDbHierarchyMeta)
        '------------------------------------------------------------
        mText = isHierInfo.HIER_TXTLG
        mExpandLevel.AbapValue = isHierInfo.STARTLEVEL
        mChildPosition.AbapValue = isHierInfo.NODEPOSITION
        ' Goes through the read-only property, which returns the mSuppressParentsWithOneChild
        ' object itself, so this has the same effect as writing the field.
        HierarchySuppressParentsWithOneChild.AbapValue = isHierInfo.SPOC_FLAG
        mSuppressPostableNodes.AbapValue = isHierInfo.ALEAFNODSP
        mSuppressPostableNodesChangeable = Not QDgEnum.ToBoolean(isHierInfo.ALEAFNODCH)
        mIsExisting = True 'If the meta data could be read, the hierarchy exist
        mHierarchyDisaggregation.AbapValue = "0" 'Disaggregation property is needed later on, but wasn't read from the server
    End Sub 'FromTable ( 2 )

    Public ReadOnly Property Characteristic() As QDbCharacteristic
        Get
            Return mCharacteristic
        End Get
    End Property 'Characteristic

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property 'Name

    Public ReadOnly Property Version() As String
        Get
            Return mVersion
        End Get
    End Property 'Version

    Public ReadOnly Property DateTo() As String
        Get
            Return mDateTo
        End Get
    End Property 'DateTo

    Public ReadOnly Property Text() As String
        Get
            Return mText
        End Get
    End Property 'Text

    Public ReadOnly Property HierarchyExpandLevel() As QDpString
        Get
            Return mExpandLevel
        End Get
    End Property 'HierarchyExpandLevel

    Public ReadOnly Property HierarchySuppressParentsWithOneChild() As QDpString
        Get
            Return mSuppressParentsWithOneChild
        End Get
    End Property 'HierarchySuppressParentsWithOneChild

    Public ReadOnly Property HierarchyChildPosition() As QDpString
        Get
            Return mChildPosition
        End Get
    End Property

    ''' <summary>
    ''' A fixed value, independent of the instance, equal to the child position the shared
    ''' constructor puts into Empty.
    ''' </summary>
    Public ReadOnly Property HierarchyChildPositionDefault() As String
        Get
            Return "2"
        End Get
    End Property 'HierarchyChildPositionDefault

    Public ReadOnly Property HierarchySuppressPostableNodes() As QDpString
        Get
            Return mSuppressPostableNodes
        End Get
    End Property 'HierarchySuppressPostableNodes

    Public ReadOnly Property HierarchySuppressPostableNodesChangeable() As Boolean
        Get
            Return mSuppressPostableNodesChangeable
        End Get
    End Property 'HierarchySuppressPostableNodesChangeable

    Public ReadOnly Property HierarchySuppressRestLine() As QDpBoolean
        Get
            Return mSuppressRestLine
        End Get
    End Property 'HierarchySuppressRestLine

    ''' <summary>
    ''' True only after a FromTable overload ran. Create (2) can return an object with False when
    ''' the RFC returned no row.
    ''' </summary>
    Public ReadOnly Property IsExisting() As Boolean
        Get
            Return mIsExisting
        End Get
    End Property 'IsExisting

    Public ReadOnly Property HierarchyDisaggregation() As QDpString
        Get
            Return mHierarchyDisaggregation
        End Get
    End Property

    'hierarchy meta data are shared among several entities
    Public Shared Empty As QDbHierarchyMeta

    Private mCharacteristic As QDbCharacteristic
    Private mName As String
    Private mVersion As String
    Private mDateTo As String
    Private mText As String
    ''' <summary>
    ''' Each QDp wrapper is created with this instance as owner and the name of the public property
    ''' that exposes it. FromTable and the shared constructor only write values into the wrappers
    ''' and never replace them.
    ''' </summary>
    Private mExpandLevel As New QDpString(Me, "HierarchyExpandLevel")
    Private mSuppressParentsWithOneChild As New QDpString(Me, "HierarchySuppressParentsWithOneChild")
    Private mChildPosition As New QDpString(Me, "HierarchyChildPosition")
    Private mSuppressPostableNodes As New QDpString(Me, "HierarchySuppressPostableNodes")
    Private mSuppressPostableNodesChangeable As Boolean 'This property is read from the backend at runtime and isn't needed elsewhere
    Private mSuppressRestLine As New QDpBoolean(Me, "HierarchySuppressRestLine")
    Private mIsExisting As Boolean
    Private mHierarchyDisaggregation As New QDpString(Me, "HierarchyDisaggregation")

#Region "IQDCollectionEntry"
    Public Event KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged

    Public Shadows Event IsDisposing(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing

    ''' <summary>
    ''' The key is recomputed from characteristic name, name, version and date on each read, so it
    ''' cannot be changed by assignment. The setter discards the value.
    ''' </summary>
    Public Shadows Property Key() As String Implements IQDCollectionEntry.Key
        Get
            Return GetKey(Characteristic.Name.Value, _
                          Name, _
                          Version, _
                          DateTo _
                          )
        End Get
        Set(ByVal Value As String)
            'Do nothing any more
        End Set
    End Property

#End Region

#Region "IQDDisposable"

    Private disposed As Boolean = False

    ''' <summary>
    ''' Only records that the object was disposed, since there is nothing to release. A second call
    ''' leaves the flag True.
    ''' </summary>
    Private Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then

        End If
        Me.disposed = True

    End Sub

    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return disposed
        End Get
    End Property


    Public Overloads Sub Dispose() Implements IQDDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Key"
    ''' <summary>
    ''' Joins the four parts with "#", treating Nothing like an empty string. Version and date may
    ''' be empty, so ("CC", "H1", "", "") gives "CC#H1##". If the characteristic or hierarchy name
    ''' is empty, a debug failure is logged and the empty string is returned.
    ''' </summary>
    Public Overloads Shared Function GetKey(ByVal iCharacteristicName As String, _
                                            ByVal iHierarchyName As String, _
                                            ByVal iVersion As String, _
                                            ByVal iDateTo As String _
                                            ) As String
        Dim lResult As String = ""
        Dim lCharacteristicName As String = ""
        Dim lHierarchyName As String = ""
        Dim lVersion As String = ""
        Dim lDateTo As String = ""

        If iCharacteristicName IsNot Nothing AndAlso iCharacteristicName <> "" Then
            lCharacteristicName = iCharacteristicName
        End If

        If iHierarchyName IsNot Nothing AndAlso iHierarchyName <> "" Then
            lHierarchyName = iHierarchyName
        End If

        If iVersion IsNot Nothing AndAlso iVersion <> "" Then
            lVersion = iVersion
        End If

        If iDateTo IsNot Nothing AndAlso iDateTo <> "" Then
            lDateTo = iDateTo
        End If

        If lCharacteristicName <> "" AndAlso lHierarchyName <> "" Then
            lResult = lCharacteristicName & "#" & _
                      lHierarchyName & "#" & _
                      lVersion & "#" & _
                      lDateTo
        Else
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() & "- could not create hierarchy key", "")
        End If

        Return lResult
    End Function
#End Region

End Class 'QDbHierarchyMeta 
#End Region

''' <summary>
''' Small value types used to save and load queries: load identifiers for a query and its
''' InfoProvider, an aggregation pair with an InfoObject name, a change stamp of user and time, and
''' a hierarchy reference whose name, version and date-to parts may each be a constant or a
''' variable. As structures they are copied on assignment, so setting a field on a copy leaves the
''' original unchanged. QDsLoadInfo upper-cases its names and turns Nothing into "", so its checks
''' compare against "". QDsHierarchy builds its text and key from its three parts and looks up
''' metadata only when every part is constant.
''' </summary>
Friend Structure QDsLoadInfo

  Public QueryUid As String
  Public QueryGenUniId As String

  Private mQueryName As String
  Public Property QueryName() As String
    Get
      Return mQueryName
    End Get
    Set(ByVal Value As String)
      ' Nothing becomes "" and any other value is upper-cased, so later comparisons need no case
      ' handling.
      If Value Is Nothing Then
        mQueryName = ""
      Else
        mQueryName = Value.ToUpper
      End If
    End Set
  End Property

  Private mInfoProviderName As String
  Public Property InfoProviderName() As String
    Get
      Return mInfoProviderName
    End Get
    Set(ByVal Value As String)
      If Value Is Nothing Then
        mInfoProviderName = ""
      Else
        mInfoProviderName = Value.ToUpper
      End If
    End Set
  End Property

  Public Deleted As Boolean

  Public Sub Clear()
    QueryUid = ""
    QueryGenUniId = ""
    ' This goes through the property setters, which store "" for both names.
    QueryName = ""
    InfoProviderName = ""
    Deleted = False
  End Sub

  ''' <summary>
  ''' Any one of the three query identifiers is enough, and InfoProviderName does not count. VB
  ''' treats a Nothing string as equal to "", so a fresh structure reports False.
  ''' </summary>
  Public Function IsQuerySet() As Boolean
    Return QueryUid <> "" OrElse _
           QueryGenUniId <> "" OrElse _
           QueryName <> ""
  End Function

  Public Function IsInfoProviderSet() As Boolean
    Return (InfoProviderName <> "")
  End Function

  ''' <summary>
  ''' iQuery, its Name, its InfoProvider and that provider's Name are all dereferenced, so each must
  ''' be set.
  ''' </summary>
  Public Sub Init(ByVal iQuery As QDbQuery)
    QueryUid = iQuery.Uid
    QueryGenUniId = iQuery.GenUniId
    QueryName = iQuery.Name.Value
    InfoProviderName = iQuery.InfoProvider.Name.Value
  End Sub

End Structure


Friend Structure QDsAggregation
  Public General As QDeAggregationType
  Public [Exception] As QDeAggregationType
  Public InfoObjectName As String

  Public Sub New(ByVal iGeneral As QDeAggregationType, ByVal iException As QDeAggregationType, ByVal iInfoObjectName As String)
    General = iGeneral
    Exception = iException
    InfoObjectName = iInfoObjectName
  End Sub

  ''' <summary>
  ''' A function rather than a field, so each call returns a new value with both types Nil and an
  ''' empty name.
  ''' </summary>
  Public Shared Function Empty() As QDsAggregation
    Return New QDsAggregation(QDeAggregationType.Nil, QDeAggregationType.Nil, "")
  End Function

  ''' <summary>
  ''' Writes a header line, then the three fields as indented detail lines. ToString is called on
  ''' InfoObjectName, so it must not be Nothing.
  ''' </summary>
  Public Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
    cProtocol.IsHierarchy = True
    cProtocol.WriteLine("Aggregation")
    cProtocol.Indent()
    cProtocol.IsDetail = True
    cProtocol.WriteLine("General = " & General.ToString)
    cProtocol.WriteLine("Exception = " & [Exception].ToString)
    cProtocol.WriteLine("InfoObjectName = """ & InfoObjectName.ToString & """")
    cProtocol.IsDetail = False
    cProtocol.Unindent()
  End Sub

End Structure

Friend Structure QDsChangeData


#Region "Properties"

  Friend Name As String

  Friend DateTime As System.DateTime

  Friend ChangedWith As QueryChangedWith

#End Region

#Region "Property Access"

  Public Property [Date]() As Date
    Get
      Return Me.DateTime.Date
    End Get
    Set(ByVal Value As Date)
      ' Keeps the current time of day and replaces only the date part. The Time setter does the
      ' reverse.
      Dim lT As TimeSpan = Me.DateTime.TimeOfDay
      Me.DateTime = Value.Date.Add(lT)
    End Set
  End Property

  Public Property [Time]() As TimeSpan
    Get
      Return Me.DateTime.TimeOfDay
    End Get
    Set(ByVal Value As TimeSpan)
      ' TimeSpan.Add can roll past midnight: a value of 25 hours moves the date forward by one
      ' day.
      Me.DateTime = Me.DateTime.Date.Add(Value)
    End Set
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Stamps the change with the current user name in upper case, the local current time and a fixed
  ''' ChangedWith value.
  ''' </summary>
  Public Shared Function Create() As QDsChangeData
    Dim lThis As New QDsChangeData
    lThis.Name = QDgGlobal.UserName.ToUpper
    lThis.DateTime = System.DateTime.Now
    lThis.ChangedWith = QueryChangedWith.BEx_QueryDesigner

    Return lThis

  End Function

#End Region

End Structure

Friend Structure QDsHierarchy

  'properties
  '----------
  Friend Name As IQDNamedObject
  Friend Version As IQDNamedObject
  Friend DateTo As IQDNamedObject
  Friend TempHierJoinType As String

  ''' <summary>
  ''' Default structure with all parts Nothing, so IsHierarchy is False.
  ''' </summary>
  Public Shared Empty As QDsHierarchy

  'functions
  '---------

  Public Sub SetConstantName(ByVal iName As String)
    ' VB compares Nothing as equal to "", so both an empty and a Nothing argument leave the
    ' existing part unchanged instead of clearing it. The other SetConstant methods follow the
    ' same rule.
    If iName <> "" Then Name = New QDbValue(iName)
  End Sub

  Public Sub SetConstantName(ByVal iName As String, ByVal iText As String)
    If iName <> "" Then Name = New QDbValue(iName, iText)
  End Sub

  Public Sub SetConstantVersion(ByVal iVersion As String)
    If iVersion <> "" Then Version = New QDbValue(iVersion)
  End Sub

  Public Sub SetConstantDateTo(ByVal iDateTo As String)
    If iDateTo <> "" Then DateTo = New QDbValue(iDateTo)
  End Sub

  ''' <summary>
  ''' A part that is Nothing or a constant QDbValue counts as not variable.
  ''' </summary>
  Public ReadOnly Property NameIsVariable() As Boolean
    Get
      Return TypeOf Name Is QDbVariable
    End Get
  End Property

  Public ReadOnly Property VersionIsVariable() As Boolean
    Get
      Return TypeOf Version Is QDbVariable
    End Get
  End Property

  Public ReadOnly Property DateToIsVariable() As Boolean
    Get
      Return TypeOf DateTo Is QDbVariable
    End Get
  End Property

  Public ReadOnly Property HierarchyIsVariable() As Boolean
    Get
      Return NameIsVariable OrElse _
             VersionIsVariable OrElse _
             DateToIsVariable
    End Get
  End Property

  ''' <summary>
  ''' Depends on Name alone; a version or date-to without a name does not make a hierarchy.
  ''' </summary>
  Public ReadOnly Property IsHierarchy() As Boolean
    Get
      Return Not (Name Is Nothing)
    End Get
  End Property

  ''' <summary>
  ''' Empty when there is no name. Otherwise the parts present are joined in the order name,
  ''' version, date-to, join type. Each missing part adds no separator, so a name N with join type J
  ''' gives "N J". A constant date-to shows its raw Name, while a variable date-to shows its display
  ''' text.
  ''' </summary>
  Public ReadOnly Property Text(Optional ByVal iMultiline As Boolean = False) As String
    Get

      Dim lText As String = ""
      Dim lSeparator As String = " "

      If iMultiline Then
        lSeparator = vbNewLine
      End If

      If Not (Name Is Nothing) Then

        lText = QDgGlobal.GetDisplayText(Name, QDeTechnicalNamePresentation.Nil)
        If Not (Version Is Nothing) Then lText &= lSeparator & QDgGlobal.GetDisplayText(Version, QDeTechnicalNamePresentation.Nil)
        If Not (DateTo Is Nothing) Then
          If DateToIsVariable Then ' dateTo = variable -> display variable text
            lText &= lSeparator & QDgGlobal.GetDisplayText(DateTo, QDeTechnicalNamePresentation.Nil)
          Else
            lText &= lSeparator & DateTo.Name
          End If
        End If
        If TempHierJoinType <> "" Then lText &= lSeparator & TempHierJoinType

      End If
      Return lText
    End Get
  End Property

  Public Overloads Sub GetKeys(ByRef eName As String, _
                               ByRef eVersion As String, _
                               ByRef eDateTo As String)

    eName = QDgGlobal.GetValue(Name)
    eVersion = QDgGlobal.GetValue(Version)
    eDateTo = QDgGlobal.GetValue(DateTo)

  End Sub

  Public ReadOnly Property Key() As String
    Get

      Dim lName As String = ""
      Dim lVersion As String = ""
      Dim lDateTo As String = ""

      GetKeys(lName, lVersion, lDateTo)

      ' The parts are joined in a fixed order; if GetValue yields H, A and D, the key is H#A#D.
      Return lName + "#" + lVersion + "#" + lDateTo

    End Get
  End Property

  Public Sub ElementsGet(ByVal cElements As QDcElement, _
                         Optional ByVal iType As Type = Nothing)

    ' Adds the parts in the order name, date-to, version, and only those that pass the type check.
    If QDgGlobal.TypeChecks.IsType(Name, iType, True) Then cElements.Add(CType(Name, QDbElement), True)
    If QDgGlobal.TypeChecks.IsType(DateTo, iType, True) Then cElements.Add(CType(DateTo, QDbElement), True)
    If QDgGlobal.TypeChecks.IsType(Version, iType, True) Then cElements.Add(CType(Version, QDbElement), True)

  End Sub

  ''' <summary>
  ''' Metadata exists only for a fully constant hierarchy. It is taken from the shared
  ''' QDbInfoProvider.Hierarchies collection by a key built from the characteristic name and the
  ''' three parts. If the key is not there, it is created, but only when iForceLoad is set and the
  ''' characteristic name is not "1ERROR_IOBJ".
  ''' </summary>
  Public Function GetHierachyMeta(ByVal iCharacteristic As QDbCharacteristic, Optional ByVal iForceLoad As Boolean = True) As QDbHierarchyMeta

    Dim lHierarchyMeta As QDbHierarchyMeta

    ' Returned unchanged for a missing or variable hierarchy and for a cache miss without loading.
    ' iCharacteristic is used only inside the If.
    lHierarchyMeta = QDbHierarchyMeta.Empty

    If Me.IsHierarchy AndAlso _
       Not Me.NameIsVariable AndAlso _
       Not Me.VersionIsVariable AndAlso _
       Not Me.DateToIsVariable Then

      Dim lName As String = ""
      Dim lVersion As String = ""
      Dim lDateTo As String = ""

      Me.GetKeys(lName, lVersion, lDateTo)

      Dim lKey As String
      lKey = QDbHierarchyMeta.GetKey(iCharacteristic.Name.Value, lName, lVersion, lDateTo)

      If QDbInfoProvider.Hierarchies.Contains(lKey) Then
        lHierarchyMeta = QDbInfoProvider.Hierarchies(lKey)
      ElseIf iForceLoad AndAlso iCharacteristic.Name.Value <> "1ERROR_IOBJ" Then
        lHierarchyMeta = QDbHierarchyMeta.Create(iCharacteristic, lName, lVersion, lDateTo)
      End If

    End If

    Return lHierarchyMeta

  End Function

End Structure

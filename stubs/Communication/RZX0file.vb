' Stands in for the back end itself: the rszx function modules, working on a file store in a data
' folder (DefaultPath; backslashes are accepted). The folder holds:
'   System.xml                      the system's description (see BExSAPConnection.FromFile)
'   Operators.xml                   the formula operators (RSZ_X_OPERATOR)
'   Components/<COMPID>.xml         one saved component each: its tables (see TableXml)
'   InfoProviders/<NAME>.xml        RSZ_X_COBPRO, RSZ_X_IOBJ_CMP, RSZ_X_DIMET, RSZ_X_IOBJ_HIE,
'                                   RSZ_X_INFOPROV_CAPABILITIES; root attribute TXTLG
'   InfoObjects/<IOBJNM>.xml        RSZX_CHAVLKEYTEXT (values, texts), RSZ_X_ATTRIBUTES, RSZ_X_HIER_INFO;
'                                   root attribute DATATP="DATS" for a date (any valid date is a value)
'   ConversionTypes/<method>/<key>.xml  RSRDEP rows: the targets of a conversion type
'   Locks/<COMPUID>.lock            written while a component is locked
'   Docs/<name>.html                documentation pages, served under the UrlBase setting (optional)
'   LongTexts/<class>/<key>.html    long texts of messages (key: the number with three digits)
'   Roles.xml                       the user's role: Entry Type, Key (GENUNIID), Text (written by RoleEntryAdd)
' Every answer is read from these files and the input; a failing call queues its messages
' (message class MessageClass) for rszxMessagesGet.
Imports System.IO
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.Communication.RZX0
Imports QueryTableName = com.sap.bi.et.Communication.IRZX0.QueryTableName

Namespace com.sap.bi.et.Communication

  Public Class RZX0file
    Inherits IRZX0

    Friend Const MessageClass As String = "QDSTORE"

    Friend Shared ReadOnly MessageTexts As New Dictionary(Of Integer, String) From {
      {1, "Component &1 does not exist"},
      {2, "Technical name &1 is not valid"},
      {3, "Element &1 appears more than once"},
      {4, "Element &1 used in &2 does not exist"},
      {5, "Element &1 has the unknown type &2"},
      {6, "Element &1 restricts &2 more than once"},
      {7, "InfoProvider &1 does not exist"},
      {8, "InfoObject &1 is not in InfoProvider &2"},
      {9, "Component &1 is locked by &2"},
      {10, "No authorization for &1 on &2"},
      {11, "Value &1 does not exist for &2"},
      {12, "Component &1 is used in &2"},
      {13, "The query has no technical name or no InfoProvider"}}

    ''' <summary>The tables a component is made of, in the order they are written.</summary>
    Private Shared ReadOnly ComponentTables As QueryTableName() = {
      QueryTableName.RSZ_X_ELTDIR, QueryTableName.RSZ_X_ELTXREF, QueryTableName.RSZ_X_ELTPROP, QueryTableName.RSZ_X_ELTPRIO,
      QueryTableName.RSZ_X_ELTPRIO_2, QueryTableName.RSZ_X_ELTATTR, QueryTableName.RSZ_X_COMPDIR, QueryTableName.RSZ_X_COMPIC,
      QueryTableName.RSZ_X_SELECT, QueryTableName.RSZ_X_RANGE, QueryTableName.RSZ_X_CALC, QueryTableName.RSZ_X_CEL, QueryTableName.RSZ_X_VAR}

    ''' <summary>The row type of a table: the enum's own ToString may give an alias.</summary>
    Private Shared Function TableName(ByVal iName As QueryTableName) As String
      Select Case iName
        Case QueryTableName.RSZ_X_ELTDIR : Return "RSZ_X_ELTDIR"
        Case QueryTableName.RSZ_X_ELTXREF : Return "RSZ_X_ELTXREF"
        Case QueryTableName.RSZ_X_ELTPROP : Return "RSZ_X_ELTPROP"
        Case QueryTableName.RSZ_X_ELTPRIO : Return "RSZ_X_ELTPRIO"
        Case QueryTableName.RSZ_X_ELTPRIO_2 : Return "RSZ_X_ELTPRIO_2"
        Case QueryTableName.RSZ_X_ELTATTR : Return "RSZ_X_ELTATTR"
        Case QueryTableName.RSZ_X_COMPDIR : Return "RSZ_X_COMPDIR"
        Case QueryTableName.RSZ_X_COMPIC : Return "RSZ_X_COMPIC"
        Case QueryTableName.RSZ_X_SELECT : Return "RSZ_X_SELECT"
        Case QueryTableName.RSZ_X_RANGE : Return "RSZ_X_RANGE"
        Case QueryTableName.RSZ_X_CALC : Return "RSZ_X_CALC"
        Case QueryTableName.RSZ_X_CEL : Return "RSZ_X_CEL"
        Case Else : Return "RSZ_X_VAR"
      End Select
    End Function

    ''' <summary>The element types the store accepts (ELTDIR.DEFTP).</summary>
    Private Shared ReadOnly ElementTypes As String() = {"REP", "STR", "SEL", "CKF", "RKF", "VAR", "SOB", "FML", "ATR", "FLT", "CON", "EXC", "CHA", "CEL", "STM", "SHT", "DIM", "STI", "CEI"}

    ''' <summary>The fields through which an element refers to other elements.</summary>
    Private Shared ReadOnly ReferenceFields As String() = {"TELTUID", "LOW", "HIGH", "OPER1", "OPER2", "MEMUID1", "MEMUID2", "REFERENCE_UID"}

    ''' <summary>Timestamps this process wrote, by COMPUID: a stored timestamp among them is no one else's change.</summary>
    Private Shared ReadOnly sWrittenTimestamps As New Dictionary(Of String, String)

    Private mMessages As New List(Of RRX_MESG)
    Private mDefaultPath As String = ""

    Public Property FileIsXML As Boolean = True

    ''' <summary>The data folder; "" means the data folder beside this library.</summary>
    Public Property DefaultPath() As String
      Get
        Return mDefaultPath
      End Get
      Set(ByVal value As String)
        mDefaultPath = If(value, "")
      End Set
    End Property

    Friend ReadOnly Property Folder() As String
      Get
        If mDefaultPath = "" Then Return Path.Combine(Path.GetDirectoryName(GetType(RZX0file).Assembly.Location), "data")
        Return NormalizePath(mDefaultPath)
      End Get
    End Property

    Friend Shared Function NormalizePath(ByVal iPath As String) As String
      If iPath Is Nothing Then Return ""
      Return iPath.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

#Region "Store"

    ''' <summary>One stored component: its file and its tables.</summary>
    Private Class Stored
      Public File As String
      Public Tables As Dictionary(Of String, IList)

      Public Function Table(ByVal iName As QueryTableName) As IList
        Dim lTable As IList = Nothing
        If Not Tables.TryGetValue(TableName(iName), lTable) Then
          lTable = TableXml.NewTable(TableName(iName))
          Tables(TableName(iName)) = lTable
        End If
        Return lTable
      End Function

      Public ReadOnly Property CompDir() As RSZ_X_COMPDIR
        Get
          Dim lTable As IList = Table(QueryTableName.RSZ_X_COMPDIR)
          Return If(lTable.Count = 0, Nothing, CType(lTable(0), RSZ_X_COMPDIR))
        End Get
      End Property

      ''' <summary>The root element's row of iName (the one keyed by the COMPDIR's COMPUID).</summary>
      Public Function RootRow(ByVal iName As QueryTableName) As Object
        If CompDir Is Nothing Then Return Nothing
        For Each lRow As Object In Table(iName)
          If KeyOf(iName, lRow) = CompDir.COMPUID Then Return lRow
        Next
        Return Nothing
      End Function
    End Class

    Private ReadOnly Property ComponentFolder() As String
      Get
        Return Path.Combine(Folder, "Components")
      End Get
    End Property

    Private Function LoadAll() As List(Of Stored)
      Dim lResult As New List(Of Stored)
      If Not Directory.Exists(ComponentFolder) Then Return lResult
      Dim lFiles As String() = Directory.GetFiles(ComponentFolder, "*.xml")
      Array.Sort(lFiles, StringComparer.Ordinal)
      For Each lFile As String In lFiles
        Dim lStored As New Stored With {.File = lFile, .Tables = TableXml.Read(lFile)}
        If lStored.CompDir IsNot Nothing Then lResult.Add(lStored)
      Next
      Return lResult
    End Function

    ''' <summary>The field that says which element a row belongs to.</summary>
    Private Shared Function KeyOf(ByVal iTable As QueryTableName, ByVal iRow As Object) As String
      Select Case iTable
        Case QueryTableName.RSZ_X_ELTXREF : Return TableXml.Value(iRow, "SELTUID")
        Case QueryTableName.RSZ_X_VAR : Return TableXml.Value(iRow, "VARUNIID")
        Case QueryTableName.RSZ_X_COMPDIR, QueryTableName.RSZ_X_COMPIC : Return TableXml.Value(iRow, "COMPUID")
        Case Else : Return TableXml.Value(iRow, "ELTUID")
      End Select
    End Function

    ''' <summary>
    ''' The rows of all stored components, each element's rows taken from one file only: the
    ''' file of its own component, else the first that holds it.
    ''' </summary>
    Private Shared Function Union(ByVal iStore As List(Of Stored)) As Dictionary(Of QueryTableName, List(Of Object))
      Dim lOwner As New Dictionary(Of String, Stored)
      For Each lStored As Stored In iStore
        lOwner(lStored.CompDir.COMPUID) = lStored
      Next
      For Each lStored As Stored In iStore
        For Each lRow As RSZ_X_ELTDIR In lStored.Table(QueryTableName.RSZ_X_ELTDIR)
          If Not lOwner.ContainsKey(lRow.ELTUID) Then lOwner(lRow.ELTUID) = lStored
        Next
      Next
      Dim lResult As New Dictionary(Of QueryTableName, List(Of Object))
      For Each lName As QueryTableName In ComponentTables
        lResult(lName) = New List(Of Object)
        For Each lStored As Stored In iStore
          For Each lRow As Object In lStored.Table(lName)
            Dim lFrom As Stored = Nothing
            If Not lOwner.TryGetValue(KeyOf(lName, lRow), lFrom) OrElse lFrom Is lStored Then lResult(lName).Add(lRow)
          Next
        Next
      Next
      Return lResult
    End Function

    ''' <summary>
    ''' The uids reachable from iRoot: targets of its cross references and elements named in
    ''' its rows' reference fields; iStopAt (other components) is not entered.
    ''' </summary>
    Private Shared Function Closure(ByVal iRows As Dictionary(Of QueryTableName, List(Of Object)), ByVal iRoot As String,
                                    Optional ByVal iStopAt As ICollection(Of String) = Nothing) As HashSet(Of String)
      Dim lKnown As New HashSet(Of String)
      For Each lRow As RSZ_X_ELTDIR In iRows(QueryTableName.RSZ_X_ELTDIR)
        lKnown.Add(lRow.ELTUID)
      Next
      Dim lByElement As New Dictionary(Of String, List(Of Object))
      For Each lEntry As KeyValuePair(Of QueryTableName, List(Of Object)) In iRows
        For Each lRow As Object In lEntry.Value
          Dim lKey As String = KeyOf(lEntry.Key, lRow)
          If Not lByElement.ContainsKey(lKey) Then lByElement(lKey) = New List(Of Object)
          lByElement(lKey).Add(lRow)
        Next
      Next
      Dim lResult As New HashSet(Of String) From {iRoot}
      Dim lQueue As New Queue(Of String)
      lQueue.Enqueue(iRoot)
      Do While lQueue.Count > 0
        Dim lRows As List(Of Object) = Nothing
        If Not lByElement.TryGetValue(lQueue.Dequeue(), lRows) Then Continue Do
        For Each lRow As Object In lRows
          For Each lField As String In ReferenceFields
            Dim lUid As String = TableXml.Value(lRow, lField)
            If lKnown.Contains(lUid) AndAlso Not lResult.Contains(lUid) AndAlso (iStopAt Is Nothing OrElse Not iStopAt.Contains(lUid)) Then
              lResult.Add(lUid)
              lQueue.Enqueue(lUid)
            End If
          Next
        Next
      Loop
      Return lResult
    End Function

    ''' <summary>Copies the rows of the given elements into a new table set with all 13 tables.</summary>
    Private Shared Sub AddRows(ByVal cTables As Hashtable, ByVal iRows As Dictionary(Of QueryTableName, List(Of Object)),
                               ByVal iUids As HashSet(Of String), ByVal cTaken As HashSet(Of Object))
      For Each lName As QueryTableName In ComponentTables
        If Not cTables.ContainsKey(lName) Then cTables.Add(lName, TableXml.NewTable(TableName(lName)))
        Dim lTable As IList = CType(cTables(lName), IList)
        For Each lRow As Object In iRows(lName)
          If iUids.Contains(KeyOf(lName, lRow)) AndAlso cTaken.Add(lRow) Then lTable.Add(TableXml.CopyRow(lRow, Nothing))
        Next
      Next
    End Sub

    Private Shared Function NewTableSet() As Hashtable
      Dim lTables As New Hashtable
      For Each lName As QueryTableName In ComponentTables
        lTables.Add(lName, TableXml.NewTable(TableName(lName)))
      Next
      Return lTables
    End Function

    Private Function Find(ByVal iStore As List(Of Stored), ByVal iName As String, ByVal iCompUid As String,
                         ByVal iGenUniId As String, ByVal iDeftp As String) As Stored
      For Each lStored As Stored In iStore
        Dim lCompDir As RSZ_X_COMPDIR = lStored.CompDir
        Dim lCompIc As RSZ_X_COMPIC = CType(lStored.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC)
        Dim lEltDir As RSZ_X_ELTDIR = CType(lStored.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
        If iDeftp <> "" AndAlso (lEltDir Is Nothing OrElse lEltDir.DEFTP <> iDeftp) Then Continue For
        If iCompUid <> "" AndAlso lCompDir.COMPUID = iCompUid Then Return lStored
        If iGenUniId <> "" AndAlso lCompIc IsNot Nothing AndAlso lCompIc.GENUNIID = iGenUniId Then Return lStored
        If iName <> "" AndAlso String.Equals(lCompDir.COMPID, iName, StringComparison.OrdinalIgnoreCase) Then Return lStored
      Next
      Return Nothing
    End Function

    Private Function InfoProviderFile(ByVal iName As String) As String
      Return Path.Combine(Path.Combine(Folder, "InfoProviders"), iName & ".xml")
    End Function

    Private Function InfoObjectTables(ByVal iIobjnm As String) As Dictionary(Of String, IList)
      Dim lFile As String = Path.Combine(Path.Combine(Folder, "InfoObjects"), iIobjnm & ".xml")
      If iIobjnm = "" OrElse Not File.Exists(lFile) Then Return New Dictionary(Of String, IList)
      Return TableXml.Read(lFile)
    End Function

    Private Shared Function TableOf(ByVal iTables As Dictionary(Of String, IList), ByVal iName As String) As IList
      Dim lTable As IList = Nothing
      If iTables.TryGetValue(iName, lTable) Then Return lTable
      Return TableXml.NewTable(iName)
    End Function

    Private Shared Function NewUid() As String
      Return Guid.NewGuid().ToString("N").Substring(0, 25).ToUpperInvariant()
    End Function

    Private ReadOnly Property UserName() As String
      Get
        Dim lUser As String = CommunicationFactory.SAPConnection.BWUser
        Return If(lUser = "", Environment.UserName.ToUpperInvariant(), lUser.ToUpperInvariant())
      End Get
    End Property

#End Region

#Region "Messages"

    ''' <summary>Starts the message queue of a failing call.</summary>
    Private Sub Fail(ByVal iNumber As Integer, ParamArray iArguments() As String)
      mMessages.Clear()
      Queue(iNumber, iArguments)
    End Sub

    Private Sub Queue(ByVal iNumber As Integer, ParamArray iArguments() As String)
      Dim lMessage As New RRX_MESG With {.MSGTY = "E", .ARBGB = MessageClass, .TXTNR = iNumber.ToString("000")}
      If iArguments.Length > 0 Then lMessage.MSGV1 = iArguments(0)
      If iArguments.Length > 1 Then lMessage.MSGV2 = iArguments(1)
      If iArguments.Length > 2 Then lMessage.MSGV3 = iArguments(2)
      If iArguments.Length > 3 Then lMessage.MSGV4 = iArguments(3)
      mMessages.Add(lMessage)
    End Sub

    ''' <summary>Hands over what the last failing call queued: all ("0000") or the next one.</summary>
    Public Overrides Sub rszxMessagesGet(ByVal iFixedType As String, ByVal cMessages As RRX_MESGTable, ByRef eNumberOfErrors As Integer)
      Dim lCount As Integer = If(iFixedType = "0000", mMessages.Count, Math.Min(1, mMessages.Count))
      cMessages.AddRange(mMessages.GetRange(0, lCount))
      mMessages.RemoveRange(0, lCount)
      eNumberOfErrors = 0
    End Sub

#End Region

#Region "Components"

    Public Overrides Sub rszxComponentGet(ByVal iName As String, ByVal iCompUid As String, ByVal iGenUniId As String, ByVal iListMode As Boolean,
                                ByVal iDeftp As String, ByVal iInfoCube As String, ByVal iIobjnm As String, ByVal iSelMode As String,
                                ByRef eTransaction As String, ByRef eFlag As Boolean, ByRef eTables As Hashtable, ByRef eRc As Integer,
                                ByVal iEqApplication As String)
      Dim lStore As List(Of Stored) = LoadAll()
      Dim lRows As Dictionary(Of QueryTableName, List(Of Object)) = Union(lStore)
      eTables = NewTableSet()
      eRc = 0
      If Not iListMode Then
        Dim lFound As Stored = Find(lStore, iName, iCompUid, iGenUniId, If(iDeftp, ""))
        If lFound Is Nothing Then
          Fail(1, If(iName <> "", iName, If(iCompUid <> "", iCompUid, iGenUniId)))
          eRc = 4
          Return
        End If
        AddRows(eTables, lRows, Closure(lRows, lFound.CompDir.COMPUID), New HashSet(Of Object))
        eTransaction = lFound.CompDir.COMPUID
        Return
      End If
      Dim lTaken As New HashSet(Of Object)
      For Each lStored As Stored In lStore
        If ListMatches(lStored, lRows, iDeftp, iInfoCube, iIobjnm, iSelMode) Then
          AddRows(eTables, lRows, Closure(lRows, lStored.CompDir.COMPUID), lTaken)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Whether a stored component belongs in a list: its type, its InfoProvider, for variables
    ''' the characteristic and the variable type (a digit), for structures with ("1") or without
    ''' ("0") key figures.
    ''' </summary>
    Private Shared Function ListMatches(ByVal iStored As Stored, ByVal iRows As Dictionary(Of QueryTableName, List(Of Object)),
                                        ByVal iDeftp As String, ByVal iInfoCube As String, ByVal iIobjnm As String, ByVal iSelMode As String) As Boolean
      Dim lEltDir As RSZ_X_ELTDIR = CType(iStored.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
      If lEltDir Is Nothing OrElse lEltDir.DEFTP <> iDeftp Then Return False
      Dim lCompIc As RSZ_X_COMPIC = CType(iStored.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC)
      If iInfoCube <> "" AndAlso (lCompIc Is Nothing OrElse lCompIc.INFOCUBE <> iInfoCube) Then Return False
      If iDeftp = "VAR" Then
        Dim lVar As RSZ_X_VAR = CType(iStored.RootRow(QueryTableName.RSZ_X_VAR), RSZ_X_VAR)
        If lVar Is Nothing Then Return False
        If iIobjnm <> "" AndAlso lVar.IOBJNM <> iIobjnm Then Return False
        If iSelMode IsNot Nothing AndAlso Regex.IsMatch(iSelMode, "^\d$") AndAlso lVar.VARTYP <> iSelMode Then Return False
      ElseIf iDeftp = "STR" AndAlso (iSelMode = "0" OrElse iSelMode = "1") Then
        Dim lMembers As HashSet(Of String) = Closure(iRows, iStored.CompDir.COMPUID)
        Dim lWithKeyFigures As Boolean = False
        For Each lSelect As RSZ_X_SELECT In iRows(QueryTableName.RSZ_X_SELECT)
          If lMembers.Contains(lSelect.ELTUID) AndAlso lSelect.IOBJNM = "1KYFNM" Then lWithKeyFigures = True
        Next
        If lWithKeyFigures <> (iSelMode = "1") Then Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Saves the components in the tables (each one with a COMPDIR row gets its own file) after
    ''' the query check; virtual uids get new ones, reported in the caller's UID_SERVER table.
    ''' </summary>
    Public Overrides Sub rszxComponentSetNew(ByVal iCompUid As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal iRole As String,
                                   ByVal iNode As String, ByVal iTables As Hashtable, ByRef eSaveRequired As Boolean,
                                   ByRef eTransaction As String, ByRef eRc As Integer)
      eSaveRequired = False
      If Not Check(iCompUid, iTables) Then
        eRc = 4
        Return
      End If
      ' New uids for the virtual ones, reported to the caller.
      Dim lMap As New Dictionary(Of String, String)
      For Each lTable As IList In TableXml.QueryTables(iTables)
        For Each lRow As Object In lTable
          For Each lField As Reflection.FieldInfo In TableXml.Fields(lRow.GetType())
            Dim lValue As String = CStr(lField.GetValue(lRow))
            If lValue IsNot Nothing AndAlso lValue.StartsWith("!VIRTUAL-") AndAlso Not lMap.ContainsKey(lValue) Then lMap(lValue) = NewUid()
          Next
        Next
      Next
      Dim lUidServer As RSZ_X_UID_SERVERTable = TryCast(iTables(QueryTableName.RSZ_X_UID_SERVER), RSZ_X_UID_SERVERTable)
      If lUidServer Is Nothing Then
        lUidServer = New RSZ_X_UID_SERVERTable()
        iTables(QueryTableName.RSZ_X_UID_SERVER) = lUidServer
      End If
      For Each lPair As KeyValuePair(Of String, String) In lMap
        lUidServer.Add(New RSZ_X_UID_SERVER With {.VIRTUAL = lPair.Key, .ACTUAL = lPair.Value})
      Next
      ' The rows to store, with the new uids.
      Dim lRows As New Dictionary(Of QueryTableName, List(Of Object))
      For Each lName As QueryTableName In ComponentTables
        lRows(lName) = New List(Of Object)
        Dim lTable As IList = TryCast(iTables(lName), IList)
        If lTable Is Nothing Then Continue For
        For Each lRow As Object In lTable
          lRows(lName).Add(TableXml.CopyRow(lRow, lMap))
        Next
      Next
      Dim lRoot As String = If(lMap.ContainsKey(iCompUid), lMap(iCompUid), iCompUid)
      Dim lStamp As String = DateTime.Now.ToString("yyyyMMddHHmmss")
      Dim lComponents As New List(Of String)
      For Each lCompDir As RSZ_X_COMPDIR In lRows(QueryTableName.RSZ_X_COMPDIR)
        lComponents.Add(lCompDir.COMPUID)
        If lCompDir.NOT_CHANGED = "X" Then Continue For
        If lCompDir.CREATEDDAT = "" Then
          lCompDir.CREATEDDAT = lStamp.Substring(0, 8)
          lCompDir.CREATEDTIM = lStamp.Substring(8)
          lCompDir.OWNER = UserName
        End If
        lCompDir.TIMESTMP = lStamp
        lCompDir.TSTPDAT = lStamp.Substring(0, 8)
        lCompDir.TSTPTIM = lStamp.Substring(8)
        lCompDir.TSTPNM = UserName
      Next
      Dim lStore As List(Of Stored) = LoadAll()
      For Each lCompIc As RSZ_X_COMPIC In lRows(QueryTableName.RSZ_X_COMPIC)
        ' A GENUNIID is new, or it stays with the component that has it; a stored component keeps its own.
        Dim lSelf As Stored = Find(lStore, "", lCompIc.COMPUID, "", "")
        If lCompIc.GENUNIID = "" AndAlso lSelf IsNot Nothing AndAlso lSelf.RootRow(QueryTableName.RSZ_X_COMPIC) IsNot Nothing Then lCompIc.GENUNIID = CType(lSelf.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC).GENUNIID
        Dim lHolder As Stored = If(lCompIc.GENUNIID = "", Nothing, Find(lStore, "", "", lCompIc.GENUNIID, ""))
        If lCompIc.GENUNIID = "" OrElse (lHolder IsNot Nothing AndAlso lHolder.CompDir.COMPUID <> lCompIc.COMPUID) Then lCompIc.GENUNIID = NewUid()
        If lCompIc.COMPUID = lRoot Then eTransaction = lCompIc.GENUNIID
      Next
      ' Each component takes the elements it reaches without entering another component; the
      ' root takes the rest, except elements that another stored component owns.
      Dim lForeign As New HashSet(Of String)
      For Each lStored As Stored In lStore
        If Not lComponents.Contains(lStored.CompDir.COMPUID) Then
          For Each lRow As RSZ_X_ELTDIR In lStored.Table(QueryTableName.RSZ_X_ELTDIR)
            lForeign.Add(lRow.ELTUID)
          Next
        End If
      Next
      Dim lAssigned As New HashSet(Of String)
      Dim lOwned As New Dictionary(Of String, HashSet(Of String))
      For Each lComponent As String In lComponents
        If lComponent = lRoot Then Continue For
        Dim lOthers As New List(Of String)(lComponents)
        lOthers.Remove(lComponent)
        lOwned(lComponent) = Closure(lRows, lComponent, lOthers)
        lOwned(lComponent).ExceptWith(lAssigned)
        lAssigned.UnionWith(lOwned(lComponent))
      Next
      If lComponents.Contains(lRoot) Then
        lOwned(lRoot) = New HashSet(Of String)
        For Each lName As QueryTableName In ComponentTables
          For Each lRow As Object In lRows(lName)
            Dim lKey As String = KeyOf(lName, lRow)
            If Not lAssigned.Contains(lKey) AndAlso (lKey = lRoot OrElse Not lForeign.Contains(lKey)) Then lOwned(lRoot).Add(lKey)
          Next
        Next
      End If
      For Each lPair As KeyValuePair(Of String, HashSet(Of String)) In lOwned
        Dim lOld As Stored = Find(lStore, "", lPair.Key, "", "")
        ' A stored component that the caller sends as unchanged stays as it is stored.
        If lOld IsNot Nothing AndAlso lRows(QueryTableName.RSZ_X_COMPDIR).Exists(Function(iRow) KeyOf(QueryTableName.RSZ_X_COMPDIR, iRow) = lPair.Key AndAlso CType(iRow, RSZ_X_COMPDIR).NOT_CHANGED = "X") Then Continue For
        If lOld IsNot Nothing Then File.Delete(lOld.File)
        Dim lTables As New List(Of IList)
        Dim lCompId As String = ""
        For Each lName As QueryTableName In ComponentTables
          Dim lTable As IList = TableXml.NewTable(TableName(lName))
          For Each lRow As Object In lRows(lName)
            If lPair.Value.Contains(KeyOf(lName, lRow)) Then lTable.Add(lRow)
            If lName = QueryTableName.RSZ_X_COMPDIR AndAlso KeyOf(lName, lRow) = lPair.Key Then lCompId = CType(lRow, RSZ_X_COMPDIR).COMPID
          Next
          lTables.Add(lTable)
        Next
        TableXml.Write(Path.Combine(ComponentFolder, If(Regex.IsMatch(lCompId, "^[A-Za-z0-9_]+$"), lCompId, lPair.Key) & ".xml"), lTables)
        sWrittenTimestamps(lPair.Key) = lStamp
      Next
      eRc = 0
    End Sub

    ''' <summary>Removes a stored component, unless another one uses it.</summary>
    Public Overrides Sub rszxComponentDelete(ByVal iCompUid As String, ByVal iMode As String, ByVal iIsVariable As Boolean, ByRef eRc As Integer)
      Dim lStore As List(Of Stored) = LoadAll()
      Dim lFound As Stored = Find(lStore, "", iCompUid, "", "")
      If lFound Is Nothing Then
        Fail(1, iCompUid)
        eRc = 4
        Return
      End If
      Dim lUsers As RSZ_X_WHERE_USED_INFOTable = WhereUsed(lStore, iCompUid)
      If lUsers.Count > 0 Then
        Fail(12, lFound.CompDir.COMPID, lUsers(0).TECHNAME)
        eRc = 4
        Return
      End If
      File.Delete(lFound.File)
      eRc = 0
    End Sub

    ''' <summary>rc 0; eIsNew True when no component has the name (or uid), else its uid, GENUNIID, type and InfoProvider.</summary>
    Public Overrides Sub rszxComponentExist(ByVal iName As String, ByVal iCompUid As String, ByVal iFlag1 As Boolean, ByVal iFlag2 As Boolean,
                                  ByVal iFlag3 As Boolean, ByRef eCompUid As String, ByRef eGenUniId As String, ByRef eIsNew As Boolean,
                                  ByRef eDeftp As String, ByRef eInfoCube As String, ByRef eReserved As String, ByRef eRc As Integer)
      Dim lFound As Stored = Find(LoadAll(), If(iName, ""), If(iName <> "", "", If(iCompUid, "")), "", "")
      eRc = 0
      eIsNew = lFound Is Nothing
      eCompUid = "" : eGenUniId = "" : eDeftp = "" : eInfoCube = "" : eReserved = ""
      If lFound Is Nothing Then Return
      eCompUid = lFound.CompDir.COMPUID
      Dim lCompIc As RSZ_X_COMPIC = CType(lFound.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC)
      If lCompIc IsNot Nothing Then
        eGenUniId = lCompIc.GENUNIID
        eInfoCube = lCompIc.INFOCUBE
      End If
      Dim lEltDir As RSZ_X_ELTDIR = CType(lFound.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
      If lEltDir IsNot Nothing Then eDeftp = lEltDir.DEFTP
    End Sub

    Private Shared Function IsValidName(ByVal iName As String) As Boolean
      Return iName IsNot Nothing AndAlso Regex.IsMatch(iName, "^[A-Z][A-Z0-9_]{0,29}$")
    End Function

    ''' <summary>A technical name: 1 to 30 capital letters, digits or "_", starting with a letter.</summary>
    Public Overrides Sub rszxComponentNameCheck(ByVal iName As String, ByRef eRc As Integer)
      eRc = 0
      If IsValidName(iName) Then Return
      Fail(2, iName)
      eRc = 4
    End Sub

    ''' <summary>Allowed when System.xml has an Authority row for the type (or "*") and activity (or "*"), and the InfoProvider exists.</summary>
    Public Overrides Sub rszxComponentAuthtyCheck(ByVal iInfoCube As String, ByVal iCompId As String, ByVal iReserved1 As String, ByVal iReserved2 As String,
                                        ByVal iDeftp As String, ByVal iActivity As String, ByRef eRc As Integer)
      eRc = 0
      If iInfoCube <> "" AndAlso Not File.Exists(InfoProviderFile(iInfoCube)) Then
        Fail(7, iInfoCube)
        eRc = 4
        Return
      End If
      Dim lSystem As String = Path.Combine(Folder, "System.xml")
      If File.Exists(lSystem) Then
        ' Each Authority row grants its type and activity to whoever runs the program, because no
        ' user name is compared here. The back end instead decides by the authorizations of the
        ' logged-on user.
        For Each lAuthority As Xml.Linq.XElement In Xml.Linq.XDocument.Load(lSystem).Root.Elements("Authority")
          Dim lType As String = CStr(lAuthority.Attribute("Deftp"))
          Dim lActivity As String = CStr(lAuthority.Attribute("Activity"))
          If (lType = "*" OrElse lType = iDeftp) AndAlso (lActivity = "*" OrElse lActivity = iActivity) Then Return
        Next
      End If
      Fail(10, iDeftp, If(iCompId <> "", iCompId, iInfoCube))
      eRc = 4
    End Sub

    Private Function LockFile(ByVal iCompUid As String) As String
      Return Path.Combine(Path.Combine(Folder, "Locks"), iCompUid & ".lock")
    End Function

    ''' <summary>Locks a component by a lock file holding user and process; someone else's living lock refuses.</summary>
    Public Overrides Sub rszxComponentEnqueue(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iMode As String,
                                    ByRef eLockSuccess As Boolean, ByVal cTasks As RSZ_X_ELTTASKTable, ByRef eRc As Integer)
      ' A lock here is a file in the data folder, checked against a process id on the local
      ' machine. It binds only programs that share this folder, and a lock whose process has ended
      ' is simply overwritten. The back end keeps its locks in its own lock table.
      Dim lFile As String = LockFile(iCompUid)
      Dim lOwn As String = UserName & " " & Diagnostics.Process.GetCurrentProcess().Id
      If File.Exists(lFile) Then
        Dim lHolder As String() = File.ReadAllText(lFile).Split(" "c)
        If File.ReadAllText(lFile) <> lOwn AndAlso lHolder.Length = 2 AndAlso ProcessAlive(lHolder(1)) Then
          Fail(9, If(iName <> "", iName, iCompUid), lHolder(0))
          eLockSuccess = False
          eRc = 4
          Return
        End If
      End If
      Directory.CreateDirectory(Path.GetDirectoryName(lFile))
      File.WriteAllText(lFile, lOwn)
      eLockSuccess = True
      eRc = 0
    End Sub

    Private Shared Function ProcessAlive(ByVal iId As String) As Boolean
      Try
        Return Not Diagnostics.Process.GetProcessById(CInt(iId)).HasExited
      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Overrides Sub rszxComponentDequeue(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iMode As String,
                                    ByRef eRc As Integer)
      Dim lFile As String = LockFile(iCompUid)
      If File.Exists(lFile) AndAlso File.ReadAllText(lFile) = UserName & " " & Diagnostics.Process.GetCurrentProcess().Id Then File.Delete(lFile)
      eRc = 0
    End Sub

    ''' <summary>eReselectPossible when the stored component is newer than iTimestamp and this process did not write it.</summary>
    Public Overrides Sub rszxComponentTimestampChk(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iTimestamp As String,
                                         ByRef eTransaction As String, ByRef eReselectPossible As Boolean, ByRef eRc As Integer)
      eRc = 0
      eReselectPossible = False
      Dim lFound As Stored = Find(LoadAll(), "", iCompUid, "", "")
      If lFound Is Nothing Then Return
      Dim lStored As String = lFound.CompDir.TIMESTMP
      Dim lWritten As String = Nothing
      If String.CompareOrdinal(lStored, If(iTimestamp, "")) > 0 AndAlso
         Not (sWrittenTimestamps.TryGetValue(iCompUid, lWritten) AndAlso lWritten = lStored) Then
        eReselectPossible = True
        eTransaction = iCompUid
      End If
    End Sub

    Public Overrides Sub rszxQueryCheck(ByVal iQueryUid As String, ByVal iFlag As Boolean, ByVal iTables As Hashtable, ByRef eRc As Integer)
      eRc = If(Check(iQueryUid, iTables), 0, 4)
    End Sub

    ''' <summary>
    ''' Checks tables before they are stored; queues a message per fault. Rules: each ELTUID once
    ''' in ELTDIR, with a known type; every element a row refers to has an ELTDIR row (here or in
    ''' the store); a select row with SORT 1 or on 1KYFNM once per element and InfoObject; the
    ''' query has a valid technical name and an existing InfoProvider that holds every InfoObject
    ''' it selects on.
    ''' </summary>
    Private Function Check(ByVal iRootUid As String, ByVal iTables As Hashtable) As Boolean
      mMessages.Clear()
      Dim lGet = Function(iName As QueryTableName) As IList
                   Dim lTable As IList = TryCast(iTables(iName), IList)
                   Return If(lTable, TableXml.NewTable(TableName(iName)))
                 End Function
      Dim lElements As New HashSet(Of String)
      For Each lRow As RSZ_X_ELTDIR In lGet(QueryTableName.RSZ_X_ELTDIR)
        If Not lElements.Add(lRow.ELTUID) Then Queue(3, lRow.ELTUID)
        If Array.IndexOf(ElementTypes, lRow.DEFTP) < 0 Then Queue(5, lRow.ELTUID, lRow.DEFTP)
      Next
      Dim lStored As HashSet(Of String) = Nothing
      Dim lKnown = Function(iUid As String) As Boolean
                     If lElements.Contains(iUid) Then Return True
                     If lStored Is Nothing Then
                       lStored = New HashSet(Of String)
                       For Each lRow As RSZ_X_ELTDIR In Union(LoadAll())(QueryTableName.RSZ_X_ELTDIR)
                         lStored.Add(lRow.ELTUID)
                       Next
                     End If
                     Return lStored.Contains(iUid)
                   End Function
      For Each lName As QueryTableName In ComponentTables
        If lName = QueryTableName.RSZ_X_ELTDIR Then Continue For
        For Each lRow As Object In lGet(lName)
          Dim lKey As String = KeyOf(lName, lRow)
          If Not lKnown(lKey) Then Queue(4, lKey, TableName(lName))
          If lName = QueryTableName.RSZ_X_ELTXREF AndAlso Not lKnown(TableXml.Value(lRow, "TELTUID")) Then Queue(4, TableXml.Value(lRow, "TELTUID"), lKey)
        Next
      Next
      Dim lSelects As New HashSet(Of String)
      For Each lRow As RSZ_X_SELECT In lGet(QueryTableName.RSZ_X_SELECT)
        If (Val(lRow.SORT) = 1 OrElse lRow.IOBJNM = "1KYFNM") AndAlso Not lSelects.Add(lRow.ELTUID & " " & lRow.IOBJNM) Then Queue(6, lRow.ELTUID, lRow.IOBJNM)
      Next
      Dim lRootDir As RSZ_X_ELTDIR = Nothing
      For Each lRow As RSZ_X_ELTDIR In lGet(QueryTableName.RSZ_X_ELTDIR)
        If lRow.ELTUID = iRootUid Then lRootDir = lRow
      Next
      If lRootDir IsNot Nothing AndAlso lRootDir.DEFTP = "REP" Then
        Dim lCompId As String = Nothing, lInfoCube As String = Nothing
        For Each lRow As RSZ_X_COMPDIR In lGet(QueryTableName.RSZ_X_COMPDIR)
          If lRow.COMPUID = iRootUid Then lCompId = lRow.COMPID
        Next
        For Each lRow As RSZ_X_COMPIC In lGet(QueryTableName.RSZ_X_COMPIC)
          If lRow.COMPUID = iRootUid Then lInfoCube = lRow.INFOCUBE
        Next
        If lCompId Is Nothing OrElse lInfoCube Is Nothing Then
          Queue(13)
        Else
          If Not IsValidName(lCompId) Then Queue(2, lCompId)
          If Not File.Exists(InfoProviderFile(lInfoCube)) Then
            Queue(7, lInfoCube)
          Else
            Dim lObjects As New HashSet(Of String)
            For Each lRow As RSZ_X_COBPRO In TableOf(TableXml.Read(InfoProviderFile(lInfoCube)), "RSZ_X_COBPRO")
              lObjects.Add(lRow.IOBJNM)
            Next
            For Each lRow As RSZ_X_SELECT In lGet(QueryTableName.RSZ_X_SELECT)
              If lRow.IOBJNM <> "" AndAlso Not lRow.IOBJNM.StartsWith("1") AndAlso Not lObjects.Contains(lRow.IOBJNM) Then Queue(8, lRow.IOBJNM, lInfoCube)
            Next
          End If
        End If
      End If
      Return mMessages.Count = 0
    End Function

    Private Shared ReadOnly TypeTexts As New Dictionary(Of String, String) From {
      {"REP", "Query"}, {"STR", "Structure"}, {"SEL", "Restricted Key Figure"}, {"CKF", "Calculated Key Figure"},
      {"VAR", "Variable"}, {"FLT", "Filter"}}

    ''' <summary>The stored components, other than iUid's own, whose rows name iUid.</summary>
    Private Function WhereUsed(ByVal iStore As List(Of Stored), ByVal iUid As String) As RSZ_X_WHERE_USED_INFOTable
      Dim lResult As New RSZ_X_WHERE_USED_INFOTable()
      Dim lRows As Dictionary(Of QueryTableName, List(Of Object)) = Union(iStore)
      For Each lStored As Stored In iStore
        If lStored.CompDir.COMPUID = iUid OrElse Not Closure(lRows, lStored.CompDir.COMPUID).Contains(iUid) Then Continue For
        Dim lEltDir As RSZ_X_ELTDIR = CType(lStored.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
        Dim lType As String = If(lEltDir Is Nothing, "", lEltDir.DEFTP)
        Dim lText As String = Nothing
        TypeTexts.TryGetValue(lType, lText)
        lResult.Add(New RSZ_X_WHERE_USED_INFO With {.GUID = lStored.CompDir.COMPUID, .TYPE = lType, .TYPE_TEXT = If(lText, lType),
                                                   .TECHNAME = lStored.CompDir.COMPID, .TEXT = If(lEltDir Is Nothing, "", lEltDir.TXTLG)})
      Next
      Return lResult
    End Function

    Public Overrides Sub rszxWhereUsedListGet(ByVal iUid As String, ByVal iIsQuery As Boolean, ByVal cResult As RSZ_X_WHERE_USED_INFOTable, ByRef eRc As Integer)
      cResult.AddRange(WhereUsed(LoadAll(), iUid))
      eRc = 0
    End Sub

    ''' <summary>The stored components of a type ("" = all): GUID, TYPE, TECHNAME, TEXT; TYPE_TEXT holds the InfoProvider.</summary>
    Public Function ComponentList(ByVal iDeftp As String) As RSZ_X_WHERE_USED_INFOTable
      Dim lResult As New RSZ_X_WHERE_USED_INFOTable()
      For Each lStored As Stored In LoadAll()
        Dim lEltDir As RSZ_X_ELTDIR = CType(lStored.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
        Dim lCompIc As RSZ_X_COMPIC = CType(lStored.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC)
        If lEltDir Is Nothing OrElse (iDeftp <> "" AndAlso lEltDir.DEFTP <> iDeftp) Then Continue For
        lResult.Add(New RSZ_X_WHERE_USED_INFO With {.GUID = lStored.CompDir.COMPUID, .TYPE = lEltDir.DEFTP, .TECHNAME = lStored.CompDir.COMPID,
                                                   .TEXT = lEltDir.TXTLG, .TYPE_TEXT = If(lCompIc Is Nothing, "", lCompIc.INFOCUBE)})
      Next
      Return lResult
    End Function

    ''' <summary>The InfoProviders of the store: TECHNAME and TEXT.</summary>
    Public Function InfoProviderList() As RSZ_X_WHERE_USED_INFOTable
      Dim lResult As New RSZ_X_WHERE_USED_INFOTable()
      Dim lFolder As String = Path.Combine(Folder, "InfoProviders")
      If Not Directory.Exists(lFolder) Then Return lResult
      For Each lFile As String In Directory.GetFiles(lFolder, "*.xml")
        lResult.Add(New RSZ_X_WHERE_USED_INFO With {.TECHNAME = Path.GetFileNameWithoutExtension(lFile), .TEXT = TableXml.RootAttribute(lFile, "TXTLG")})
      Next
      Return lResult
    End Function

    Private ReadOnly Property RoleFile() As String
      Get
        Return Path.Combine(Folder, "Roles.xml")
      End Get
    End Property

    ''' <summary>Puts a reference (type, key, text) into the user's role (Roles.xml); False when it is there already.</summary>
    Public Function RoleEntryAdd(ByVal iType As String, ByVal iKey As String, ByVal iText As String) As Boolean
      Dim lDocument As Xml.Linq.XDocument = If(File.Exists(RoleFile), Xml.Linq.XDocument.Load(RoleFile), New Xml.Linq.XDocument(New Xml.Linq.XElement("Roles")))
      For Each lEntry As Xml.Linq.XElement In lDocument.Root.Elements("Entry")
        If CStr(lEntry.Attribute("Type")) = iType AndAlso CStr(lEntry.Attribute("Key")) = iKey Then Return False
      Next
      lDocument.Root.Add(New Xml.Linq.XElement("Entry", New Xml.Linq.XAttribute("Type", iType), New Xml.Linq.XAttribute("Key", iKey), New Xml.Linq.XAttribute("Text", If(iText, ""))))
      lDocument.Save(RoleFile)
      Return True
    End Function

    ''' <summary>The stored components the role's entries name by GENUNIID: GUID, TYPE, TECHNAME and the entry's TEXT.</summary>
    Public Function RoleEntries() As RSZ_X_WHERE_USED_INFOTable
      Dim lResult As New RSZ_X_WHERE_USED_INFOTable()
      If Not File.Exists(RoleFile) Then Return lResult
      Dim lStore As List(Of Stored) = LoadAll()
      For Each lEntry As Xml.Linq.XElement In Xml.Linq.XDocument.Load(RoleFile).Root.Elements("Entry")
        Dim lFound As Stored = Find(lStore, "", "", CStr(lEntry.Attribute("Key")), "")
        If lFound Is Nothing Then Continue For
        Dim lEltDir As RSZ_X_ELTDIR = CType(lFound.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
        lResult.Add(New RSZ_X_WHERE_USED_INFO With {.GUID = lFound.CompDir.COMPUID, .TYPE = If(lEltDir Is Nothing, "", lEltDir.DEFTP),
                                                   .TECHNAME = lFound.CompDir.COMPID, .TEXT = CStr(lEntry.Attribute("Text"))})
      Next
      Return lResult
    End Function

    ''' <summary>The URL of Docs/&lt;name&gt;.html under the UrlBase setting when the store has that page, else "".</summary>
    Friend Function DocuUrl(ByVal iName As String) As String
      If iName = "" OrElse Not File.Exists(Path.Combine(Path.Combine(Folder, "Docs"), iName & ".html")) Then Return ""
      Dim lBase As String = CommunicationFactory.SAPConnection.UrlBase
      Return If(lBase.EndsWith("/"), lBase, lBase & "/") & "docs/" & Uri.EscapeDataString(iName) & ".html"
    End Function

    Public Overrides Sub rszxDocuUrlGet(ByVal iType As String, ByVal iName As String, ByRef eUrl As String)
      eUrl = DocuUrl(iName)
    End Sub

#End Region

#Region "InfoProviders and InfoObjects"

    Public Overrides Sub rszxInfoObjectsGet(ByVal iInfoProvider As String, ByRef eText As String, ByRef eCalculatedExist As Boolean,
                                  ByRef eRestrictedExist As Boolean, ByRef eStructuresExist As Boolean,
                                  ByVal cCapabilities As RSZ_X_INFOPROV_CAPABILITIES, ByRef eCobPro As RSZ_X_COBPROTable,
                                  ByRef eIobjCmp As RSZ_X_IOBJ_CMPTable, ByRef eDimensions As RSZ_X_DIMETTable,
                                  ByRef eFolders As RSZ_X_IOBJ_HIETable, ByRef eRc As Integer)
      eCobPro = New RSZ_X_COBPROTable() : eIobjCmp = New RSZ_X_IOBJ_CMPTable()
      eDimensions = New RSZ_X_DIMETTable() : eFolders = New RSZ_X_IOBJ_HIETable()
      Dim lFile As String = InfoProviderFile(If(iInfoProvider, ""))
      If iInfoProvider = "" OrElse Not File.Exists(lFile) Then
        Fail(7, iInfoProvider)
        eRc = 4
        Return
      End If
      Dim lTables As Dictionary(Of String, IList) = TableXml.Read(lFile)
      eText = TableXml.RootAttribute(lFile, "TXTLG")
      eCobPro.AddRange(CType(TableOf(lTables, "RSZ_X_COBPRO"), RSZ_X_COBPROTable))
      eIobjCmp.AddRange(CType(TableOf(lTables, "RSZ_X_IOBJ_CMP"), RSZ_X_IOBJ_CMPTable))
      eDimensions.AddRange(CType(TableOf(lTables, "RSZ_X_DIMET"), RSZ_X_DIMETTable))
      eFolders.AddRange(CType(TableOf(lTables, "RSZ_X_IOBJ_HIE"), RSZ_X_IOBJ_HIETable))
      Dim lCapabilities As IList = TableOf(lTables, "RSZ_X_INFOPROV_CAPABILITIES")
      If cCapabilities IsNot Nothing AndAlso lCapabilities.Count > 0 Then
        Dim lRow As RSZ_X_INFOPROV_CAPABILITIES = CType(lCapabilities(0), RSZ_X_INFOPROV_CAPABILITIES)
        cCapabilities.SHEET_EXIST = lRow.SHEET_EXIST
        cCapabilities.INPUT_ALLOWED = lRow.INPUT_ALLOWED
      End If
      eCalculatedExist = False : eRestrictedExist = False : eStructuresExist = False
      Dim lFilterExist As Boolean = False
      For Each lStored As Stored In LoadAll()
        Dim lCompIc As RSZ_X_COMPIC = CType(lStored.RootRow(QueryTableName.RSZ_X_COMPIC), RSZ_X_COMPIC)
        Dim lEltDir As RSZ_X_ELTDIR = CType(lStored.RootRow(QueryTableName.RSZ_X_ELTDIR), RSZ_X_ELTDIR)
        If lCompIc Is Nothing OrElse lEltDir Is Nothing OrElse lCompIc.INFOCUBE <> iInfoProvider Then Continue For
        Select Case lEltDir.DEFTP
          Case "CKF" : eCalculatedExist = True
          Case "SEL" : eRestrictedExist = True
          Case "STR" : eStructuresExist = True
          Case "FLT" : lFilterExist = True
        End Select
      Next
      If cCapabilities IsNot Nothing Then cCapabilities.FILTER_EXIST = If(lFilterExist, "X", "")
      eRc = 0
    End Sub

    ''' <summary>A characteristic's values and texts; selections on the characteristic (EQ, CP) and 1ROWCOUNT LE n apply.</summary>
    Public Overrides Sub rszxValuesGet(ByVal iParameters As RSZX_IPAR_VAL_GETTable, ByVal iAttributes As RSZX_ATTRINMTable, ByVal iSelOpt As RSZX_SELOPTTable,
                             ByVal cExport As RSZX_EPAR_VAL_GETTable, ByVal cValues As RSZX_VALUESTable, ByVal cKeyText As RSZX_CHAVLKEYTEXTTable,
                             ByRef eRc As Integer)
      eRc = 0
      If iParameters Is Nothing OrElse iParameters.Count = 0 Then Return
      Dim lChanm As String = iParameters(0).CHANM
      Dim lLimit As Integer = Integer.MaxValue
      For Each lSelOpt As RSZX_SELOPT In If(iSelOpt, New RSZX_SELOPTTable())
        If lSelOpt.IOBJNM = "1ROWCOUNT" AndAlso lSelOpt.OPTION = "LE" Then lLimit = CInt(Val(lSelOpt.LOW))
      Next
      For Each lValue As RSZX_CHAVLKEYTEXT In TableOf(InfoObjectTables(lChanm), "RSZX_CHAVLKEYTEXT")
        If cKeyText.Count >= lLimit Then Exit For
        Dim lTake As Boolean = True
        For Each lSelOpt As RSZX_SELOPT In If(iSelOpt, New RSZX_SELOPTTable())
          If lSelOpt.IOBJNM <> lChanm Then Continue For
          ' Only CP gets pattern matching. Every other option, such as BT, NE, GT or NP, is
          ' compared as EQ against LOW, while ABAP select-options give each its own meaning. VB's
          ' Like also reads "#" as any digit and "[" as the start of a character list; in an ABAP
          ' CP pattern, "#" escapes the next character.
          Dim lHit As Boolean = If(lSelOpt.OPTION = "CP", lValue.CHAVL_EXT_NC Like lSelOpt.LOW.Replace("+", "?"), lValue.CHAVL_EXT_NC = lSelOpt.LOW)
          If lHit = (lSelOpt.SIGN = "E") Then lTake = False
        Next
        If lTake Then cKeyText.Add(lValue)
      Next
    End Sub

    Public Overrides Sub rszxAttributesGet(ByVal iChanm As String, ByVal iReserved As String, ByVal cResult As RSZ_X_ATTRIBUTESTable, ByRef eRc As Integer)
      cResult.AddRange(CType(TableOf(InfoObjectTables(iChanm), "RSZ_X_ATTRIBUTES"), RSZ_X_ATTRIBUTESTable))
      eRc = 0
    End Sub

    ''' <summary>The external forms a date may be typed in: internal, dotted, ISO and slashed.</summary>
    Private Shared ReadOnly DateFormats As String() = {"yyyyMMdd", "d.M.yyyy", "yyyy-M-d", "M/d/yyyy"}

    ''' <summary>
    ''' Checks members: "1VALUE" and "1FORMULA" (a condition's or exception's value) must be a number (written back
    ''' in invariant form), a date InfoObject (root attribute DATATP="DATS") a valid date (written back as yyyyMMdd),
    ''' others a stored value (written back as stored).
    ''' </summary>
    Public Overrides Sub rszxMultiMemberTextGet(ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal cMembers As RSZX_MEMBERTable,
                                      ByVal iReserved3 As Object, ByRef eRc As Integer)
      eRc = 0
      mMessages.Clear()
      For Each lMember As RSZX_MEMBER In cMembers
        If lMember.IOBJNM = "1VALUE" OrElse lMember.IOBJNM = "1FORMULA" Then
          Dim lFormat As New Globalization.NumberFormatInfo With {
            .NumberDecimalSeparator = CommunicationFactory.SAPConnection.NumberDecimalSeperator,
            .NumberGroupSeparator = CommunicationFactory.SAPConnection.NumberGroupSeperator}
          Dim lNumber As Decimal
          If Decimal.TryParse(lMember.MEMBER_EXT, Globalization.NumberStyles.Number, lFormat, lNumber) Then
            lMember.MEMBER_EXT = lNumber.ToString(Globalization.CultureInfo.InvariantCulture)
          Else
            Queue(11, lMember.MEMBER_EXT, lMember.IOBJNM)
          End If
          Continue For
        End If
        Dim lFile As String = Path.Combine(Path.Combine(Folder, "InfoObjects"), lMember.IOBJNM & ".xml")
        If File.Exists(lFile) AndAlso TableXml.RootAttribute(lFile, "DATATP") = "DATS" Then
          Dim lDate As DateTime
          If DateTime.TryParseExact(lMember.MEMBER_EXT, DateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, lDate) Then
            lMember.MEMBER_EXT = lDate.ToString("yyyyMMdd")
          Else
            Queue(11, lMember.MEMBER_EXT, lMember.IOBJNM)
          End If
          Continue For
        End If
        Dim lFound As Boolean = False
        For Each lValue As RSZX_CHAVLKEYTEXT In TableOf(InfoObjectTables(lMember.IOBJNM), "RSZX_CHAVLKEYTEXT")
          If String.Equals(lValue.CHAVL_EXT_NC, lMember.MEMBER_EXT, StringComparison.OrdinalIgnoreCase) Then
            lMember.MEMBER_EXT = lValue.CHAVL_EXT_NC
            lFound = True
            Exit For
          End If
        Next
        If Not lFound AndAlso lMember.CHECK_EXISTANCE = "X" Then Queue(11, lMember.MEMBER_EXT, lMember.IOBJNM)
      Next
      If mMessages.Count > 0 Then eRc = 4
    End Sub

    ''' <summary>The targets of conversion type iObjectVers (method 1CTTNM currency, 1UOMNM unit), texts filled from the target's values.</summary>
    Private Function ConversionTargets(ByVal iMethod As String, ByVal iObjectVers As String) As List(Of RSRDEP)
      Dim lResult As New List(Of RSRDEP)
      Dim lFile As String = Path.Combine(Path.Combine(Path.Combine(Folder, "ConversionTypes"), iMethod), iObjectVers & ".xml")
      If iObjectVers = "" OrElse Not File.Exists(lFile) Then Return lResult
      For Each lRow As RSRDEP In TableOf(TableXml.Read(lFile), "RSRDEP")
        If lRow.TXTSH = "" AndAlso (lRow.CHANM = "0CURRENCY" OrElse lRow.CHANM = "0UNIT") Then
          For Each lValue As RSZX_CHAVLKEYTEXT In TableOf(InfoObjectTables(lRow.CHANM), "RSZX_CHAVLKEYTEXT")
            If lValue.CHAVL_EXT_NC = lRow.CHAVL_EXT Then lRow.TXTSH = lValue.TEXT
          Next
        End If
        lResult.Add(lRow)
      Next
      Return lResult
    End Function

    Public Overrides Sub rszxMemberTextGet(ByVal iMethod As String, ByVal iObjectVers As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object,
                                 ByVal iReserved3 As Object, ByVal iOnlyActive As String, ByVal iReserved4 As Object, ByVal iLanguage As String,
                                 ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByVal iImport As RSZX_IPAR_MEMBER_TEXT_GETTable,
                                 ByVal iReserved7 As Object, ByVal cResult As RSRDEPTable, ByRef eRc As Integer)
      ' The rows come from the files unchanged: iLanguage, iOnlyActive and iImport are not read in
      ' this stub, whereas a back-end text read with a language parameter returns texts in that
      ' language.
      cResult.AddRange(ConversionTargets(iMethod, iObjectVers))
      eRc = 0
    End Sub

    Public Overrides Sub rszxMemberTextGet740(ByVal iMethod As String, ByVal iObjectVers As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object,
                                    ByVal iReserved3 As Object, ByVal iOnlyActive As String, ByVal iReserved4 As Object, ByVal iLanguage As String,
                                    ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByVal iImport As RSZX_IPAR_MEMBER_TEXT_GETTable,
                                    ByVal iReserved7 As Object, ByVal cResult As RSR_X_DEPTable, ByRef eRc As Integer)
      For Each lRow As RSRDEP In ConversionTargets(iMethod, iObjectVers)
        cResult.Add(New RSR_X_DEP With {.CHANM = lRow.CHANM, .CHAVL_EXT = lRow.CHAVL_EXT, .CHAVL_INT = lRow.CHAVL_INT, .TXTSH = lRow.TXTSH})
      Next
      eRc = 0
    End Sub

    ''' <summary>A hierarchy's properties from the characteristic's RSZ_X_HIER_INFO rows; none found leaves the output empty.</summary>
    Public Overrides Sub rszxHiernodePropGet(ByVal iInput As RSZX_IPAR_HIER_PROP_GETTable, ByVal cOutput As RSZX_EPAR_HIER_PROP_GETTable, ByRef eRc As Integer)
      eRc = 0
      If iInput Is Nothing OrElse iInput.Count = 0 Then Return
      Dim lIn As RSZX_IPAR_HIER_PROP_GET = iInput(0)
      For Each lRow As RSZ_X_HIER_INFO In TableOf(InfoObjectTables(lIn.IOBJNM), "RSZ_X_HIER_INFO")
        If lRow.HIENM = lIn.HIENM AndAlso lRow.VERSION = lIn.VERSION Then
          cOutput.Add(New RSZX_EPAR_HIER_PROP_GET With {.HIER_TXTLG = lRow.HIETXTLG, .STARTLEVEL = lRow.STRT_LVL, .NODEPOSITION = lRow.HRY_NODE_POSIT,
                                                       .SPOC_FLAG = lRow.SPOC, .ALEAFNODSP = lRow.ALEAFNODSP, .ALEAFNODCH = lRow.ALEAFNODCH})
          Return
        End If
      Next
    End Sub

    ''' <summary>The hierarchies of a characteristic: the RSZ_X_HIER_INFO rows of its InfoObject file.</summary>
    Public Function Hierarchies(ByVal iIobjnm As String) As RSZ_X_HIER_INFOTable
      Return CType(TableOf(InfoObjectTables(iIobjnm), "RSZ_X_HIER_INFO"), RSZ_X_HIER_INFOTable)
    End Function

    ''' <summary>The formula operators of Operators.xml.</summary>
    Public Overrides Sub rszxQueryDesignerInit(ByRef eOperators As RSZ_X_OPERATORTable, ByRef eRc As Integer)
      eOperators = New RSZ_X_OPERATORTable()
      Dim lFile As String = Path.Combine(Folder, "Operators.xml")
      If File.Exists(lFile) Then eOperators.AddRange(CType(TableOf(TableXml.Read(lFile), "RSZ_X_OPERATOR"), RSZ_X_OPERATORTable))
      eRc = 0
    End Sub

#End Region

  End Class

End Namespace

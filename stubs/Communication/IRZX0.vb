' Stands in for the back-end library's interface to the back end's function modules (rszx…) and the
' names of the query tables they exchange. The one implementation is the file store, RZX0file.
Imports com.sap.bi.et.Communication.RZX0

Namespace com.sap.bi.et.Communication

  ''' <summary>The back end's function modules; a class, so that its enum can be imported.</summary>
  Public MustInherit Class IRZX0

    ''' <summary>
    ''' The query tables, one bit each, also used as keys of a table set; the other names are
    ''' aliases or sets of tables that the program's elements require.
    ''' </summary>
    <Flags()>
    Public Enum QueryTableName As Integer
      RSZ_X_ELTDIR = 1
      RSZ_X_ELTTXT_UI = 2
      RSZ_X_ELTXREF = 4
      RSZ_X_ELTPROP = 8
      RSZ_X_ELTPRIO = 16
      RSZ_X_ELTPRIO_2 = 32
      RSZ_X_ELTATTR = 64
      RSZ_X_COMPDIR = 128
      RSZ_X_COMPIC = 256
      RSZ_X_SELECT = 512
      RSZ_X_RANGE = 1024
      RSZ_X_CALC = 2048
      RSZ_X_CEL = 4096
      RSZ_X_VAR = 8192
      RSZ_X_UID_SERVER = 16384
      RSZ_X_HIER_INFO = 32768
      RSZ_X_FORMULA = 65536
      RSZ_X_CELDEP = 131072
      RSZ_X_CELDYNFIL = 262144
      RSZ_X_CELFILTER = 524288
      RSZ_XREF_DATA = 1048576
      RSZ_XREF_TEXT = 2097152
      RSZ_ATTENTION = 4194304
      RSZ_S_SHEET_TAB = 8388608
      Element = RSZ_X_ELTDIR
      ElementDirectory = RSZ_X_ELTDIR
      Texts = RSZ_X_ELTTXT_UI
      ElementRef = RSZ_X_ELTXREF
      ElementProper = RSZ_X_ELTPROP
      ElementPriority = RSZ_X_ELTPRIO
      ElementPriority2 = RSZ_X_ELTPRIO_2
      ElementAttribute = RSZ_X_ELTATTR
      Component = RSZ_X_COMPDIR
      ComponentInputControl = RSZ_X_COMPIC
      Restriction = RSZ_X_SELECT
      RestrictionRange = RSZ_X_RANGE
      Formula = RSZ_X_CALC
      FormulaElement = RSZ_X_CEL
      Variable = RSZ_X_VAR
      ElementUID = RSZ_X_UID_SERVER
      HierarchyInfo = RSZ_X_HIER_INFO
      [SELECT] = RSZ_X_SELECT
      RANGE = RSZ_X_RANGE
      ''' <summary>A variable needs no table beyond ELTDIR and VAR.</summary>
      TripleLookup = 0
      COND = RSZ_X_ELTDIR Or RSZ_X_SELECT Or RSZ_X_RANGE
      FilterFilter = RSZ_X_ELTDIR Or RSZ_X_SELECT Or RSZ_X_RANGE
      rkf = RSZ_X_ELTDIR Or RSZ_X_COMPDIR Or RSZ_X_COMPIC Or RSZ_X_SELECT
      XREF_TABLE = RSZ_X_ELTDIR Or RSZ_X_ELTXREF
      ImportantViews = RSZ_X_ELTATTR
      Structure_Member_Cell_Variables = RSZ_X_ELTDIR Or RSZ_X_CEL Or RSZ_X_VAR
    End Enum

    Public MustOverride Sub rszxComponentGet(ByVal iName As String, ByVal iCompUid As String, ByVal iGenUniId As String, ByVal iListMode As Boolean,
                         ByVal iDeftp As String, ByVal iInfoCube As String, ByVal iIobjnm As String, ByVal iSelMode As String,
                         ByRef eTransaction As String, ByRef eFlag As Boolean, ByRef eTables As Hashtable, ByRef eRc As Integer,
                         ByVal iEqApplication As String)
    Public MustOverride Sub rszxComponentSetNew(ByVal iCompUid As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal iRole As String,
                            ByVal iNode As String, ByVal iTables As Hashtable, ByRef eSaveRequired As Boolean,
                            ByRef eTransaction As String, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentDelete(ByVal iCompUid As String, ByVal iMode As String, ByVal iIsVariable As Boolean, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentExist(ByVal iName As String, ByVal iCompUid As String, ByVal iFlag1 As Boolean, ByVal iFlag2 As Boolean,
                           ByVal iFlag3 As Boolean, ByRef eCompUid As String, ByRef eGenUniId As String, ByRef eIsNew As Boolean,
                           ByRef eDeftp As String, ByRef eInfoCube As String, ByRef eReserved As String, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentNameCheck(ByVal iName As String, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentAuthtyCheck(ByVal iInfoCube As String, ByVal iCompId As String, ByVal iReserved1 As String, ByVal iReserved2 As String,
                                 ByVal iDeftp As String, ByVal iActivity As String, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentEnqueue(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iMode As String,
                             ByRef eLockSuccess As Boolean, ByVal cTasks As RSZ_X_ELTTASKTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentDequeue(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iMode As String,
                             ByRef eRc As Integer)
    Public MustOverride Sub rszxComponentTimestampChk(ByVal iName As String, ByVal iCompUid As String, ByVal iReserved As String, ByVal iTimestamp As String,
                                  ByRef eTransaction As String, ByRef eReselectPossible As Boolean, ByRef eRc As Integer)
    Public MustOverride Sub rszxQueryCheck(ByVal iQueryUid As String, ByVal iFlag As Boolean, ByVal iTables As Hashtable, ByRef eRc As Integer)
    Public MustOverride Sub rszxInfoObjectsGet(ByVal iInfoProvider As String, ByRef eText As String, ByRef eCalculatedExist As Boolean,
                           ByRef eRestrictedExist As Boolean, ByRef eStructuresExist As Boolean,
                           ByVal cCapabilities As RSZ_X_INFOPROV_CAPABILITIES, ByRef eCobPro As RSZ_X_COBPROTable,
                           ByRef eIobjCmp As RSZ_X_IOBJ_CMPTable, ByRef eDimensions As RSZ_X_DIMETTable,
                           ByRef eFolders As RSZ_X_IOBJ_HIETable, ByRef eRc As Integer)
    Public MustOverride Sub rszxMessagesGet(ByVal iFixedType As String, ByVal cMessages As RRX_MESGTable, ByRef eNumberOfErrors As Integer)
    Public MustOverride Sub rszxWhereUsedListGet(ByVal iUid As String, ByVal iIsQuery As Boolean, ByVal cResult As RSZ_X_WHERE_USED_INFOTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxDocuUrlGet(ByVal iType As String, ByVal iName As String, ByRef eUrl As String)
    Public MustOverride Sub rszxQueryDesignerInit(ByRef eOperators As RSZ_X_OPERATORTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxHiernodePropGet(ByVal iInput As RSZX_IPAR_HIER_PROP_GETTable, ByVal cOutput As RSZX_EPAR_HIER_PROP_GETTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxValuesGet(ByVal iParameters As RSZX_IPAR_VAL_GETTable, ByVal iAttributes As RSZX_ATTRINMTable, ByVal iSelOpt As RSZX_SELOPTTable,
                      ByVal cExport As RSZX_EPAR_VAL_GETTable, ByVal cValues As RSZX_VALUESTable, ByVal cKeyText As RSZX_CHAVLKEYTEXTTable,
                      ByRef eRc As Integer)
    Public MustOverride Sub rszxAttributesGet(ByVal iChanm As String, ByVal iReserved As String, ByVal cResult As RSZ_X_ATTRIBUTESTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxMultiMemberTextGet(ByVal iReserved1 As Object, ByVal iReserved2 As Object, ByVal cMembers As RSZX_MEMBERTable,
                               ByVal iReserved3 As Object, ByRef eRc As Integer)
    Public MustOverride Sub rszxMemberTextGet(ByVal iMethod As String, ByVal iObjectVers As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object,
                          ByVal iReserved3 As Object, ByVal iOnlyActive As String, ByVal iReserved4 As Object, ByVal iLanguage As String,
                          ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByVal iImport As RSZX_IPAR_MEMBER_TEXT_GETTable,
                          ByVal iReserved7 As Object, ByVal cResult As RSRDEPTable, ByRef eRc As Integer)
    Public MustOverride Sub rszxMemberTextGet740(ByVal iMethod As String, ByVal iObjectVers As String, ByVal iReserved1 As Object, ByVal iReserved2 As Object,
                             ByVal iReserved3 As Object, ByVal iOnlyActive As String, ByVal iReserved4 As Object, ByVal iLanguage As String,
                             ByVal iReserved5 As Object, ByVal iReserved6 As Object, ByVal iImport As RSZX_IPAR_MEMBER_TEXT_GETTable,
                             ByVal iReserved7 As Object, ByVal cResult As RSR_X_DEPTable, ByRef eRc As Integer)

  End Class

End Namespace

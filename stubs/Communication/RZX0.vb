' Stands in for the back end's row and table types: each row is a class of String fields, each table
' a list of its rows (RowTable). Written from the fields the program reads and writes.
' Fields are "" at first; numeric fields (positions, offsets, lengths, factors) start as zeros.
Namespace com.sap.bi.et.Communication.RZX0

  Public Class RRX_MESG
    Public [MSGTY] As String = ""
    Public [ARBGB] As String = ""
    Public [TXTNR] As String = ""
    Public [MSGV1] As String = ""
    Public [MSGV2] As String = ""
    Public [MSGV3] As String = ""
    Public [MSGV4] As String = ""
  End Class

  Public Class RRX_MESGTable
    Inherits RowTable(Of RRX_MESG)
  End Class

  Public Class RSRDEP
    Public [CHANM] As String = ""
    Public [CHAVL_EXT] As String = ""
    Public [CHAVL_INT] As String = ""
    Public [TXTSH] As String = ""
  End Class

  Public Class RSRDEPTable
    Inherits RowTable(Of RSRDEP)
  End Class

  Public Class RSR_X_DEP
    Public [CHANM] As String = ""
    Public [CHAVL_EXT] As String = ""
    Public [CHAVL_INT] As String = ""
    Public [TXTSH] As String = ""
  End Class

  Public Class RSR_X_DEPTable
    Inherits RowTable(Of RSR_X_DEP)
  End Class

  ''' <summary>
  ''' This row type has no fields in this stub, so its rows carry no data, whereas a structure in
  ''' the back end's dictionary always has at least one component.
  ''' </summary>
  Public Class RSZX_ATTRINM
  End Class

  Public Class RSZX_ATTRINMTable
    Inherits RowTable(Of RSZX_ATTRINM)
  End Class

  Public Class RSZX_CHAVLKEYTEXT
    Public [CHAVL_EXT_NC] As String = ""
    Public [TEXT] As String = ""
  End Class

  Public Class RSZX_CHAVLKEYTEXTTable
    Inherits RowTable(Of RSZX_CHAVLKEYTEXT)
  End Class

  Public Class RSZX_EPAR_HIER_PROP_GET
    Public [HIER_TXTLG] As String = ""
    Public [STARTLEVEL] As String = ""
    Public [NODEPOSITION] As String = ""
    Public [SPOC_FLAG] As String = ""
    Public [ALEAFNODSP] As String = ""
    Public [ALEAFNODCH] As String = ""
  End Class

  Public Class RSZX_EPAR_HIER_PROP_GETTable
    Inherits RowTable(Of RSZX_EPAR_HIER_PROP_GET)
  End Class

  ''' <summary>
  ''' This row type has no fields in this stub, so its rows carry no data, whereas a structure in
  ''' the back end's dictionary always has at least one component.
  ''' </summary>
  Public Class RSZX_EPAR_VAL_GET
  End Class

  Public Class RSZX_EPAR_VAL_GETTable
    Inherits RowTable(Of RSZX_EPAR_VAL_GET)
  End Class

  Public Class RSZX_IPAR_HIER_PROP_GET
    Public [IOBJNM] As String = ""
    Public [HIENM] As String = ""
    Public [VERSION] As String = ""
    Public [DATETO] As String = ""
    Public [DATETO_EXT] As String = ""
  End Class

  Public Class RSZX_IPAR_HIER_PROP_GETTable
    Inherits RowTable(Of RSZX_IPAR_HIER_PROP_GET)
  End Class

  Public Class RSZX_IPAR_MEMBER_TEXT_GET
    Public [SELTP] As String = ""
  End Class

  Public Class RSZX_IPAR_MEMBER_TEXT_GETTable
    Inherits RowTable(Of RSZX_IPAR_MEMBER_TEXT_GET)
  End Class

  Public Class RSZX_IPAR_VAL_GET
    Public [HANDLE] As String = ""
    Public [CHANM] As String = ""
    Public [INFOCUBE] As String = ""
    Public [CONTEXT] As String = ""
  End Class

  Public Class RSZX_IPAR_VAL_GETTable
    Inherits RowTable(Of RSZX_IPAR_VAL_GET)
  End Class

  Public Class RSZX_MEMBER
    Public [IOBJNM] As String = ""
    Public [MEMBER_EXT] As String = ""
    Public [CHECK_EXISTANCE] As String = ""
  End Class

  Public Class RSZX_MEMBERTable
    Inherits RowTable(Of RSZX_MEMBER)
  End Class

  Public Class RSZX_SELOPT
    Public [IOBJNM] As String = ""
    Public [SIGN] As String = ""
    Public [OPTION] As String = ""
    Public [LOW] As String = ""
  End Class

  Public Class RSZX_SELOPTTable
    Inherits RowTable(Of RSZX_SELOPT)
  End Class

  ''' <summary>
  ''' This row type has no fields in this stub, so its rows carry no data, whereas a structure in
  ''' the back end's dictionary always has at least one component.
  ''' </summary>
  Public Class RSZX_VALUES
  End Class

  Public Class RSZX_VALUESTable
    Inherits RowTable(Of RSZX_VALUES)
  End Class

  Public Class RSZ_X_ATTRIBUTES
    Public [ATTRINM] As String = ""
    Public [ATTRITP] As String = ""
    Public [CHABASNM] As String = ""
    Public [CHAPRSNT] As String = ""
    Public [DATATP] As String = ""
    Public [IOBJTP] As String = ""
    Public [KYFTP] As String = ""
    Public [TXTLG] As String = ""
    Public [TXTLGFL] As String = ""
    Public [TXTMDFL] As String = ""
    Public [TXTSHFL] As String = ""
  End Class

  Public Class RSZ_X_ATTRIBUTESTable
    Inherits RowTable(Of RSZ_X_ATTRIBUTES)
  End Class

  Public Class RSZ_X_CALC
    Public [AGGRCHA] As String = ""
    Public [AGGRCHA2] As String = ""
    Public [AGGRCHA3] As String = ""
    Public [AGGRCHA4] As String = ""
    Public [AGGRCHA5] As String = ""
    Public [AGGREXC] As String = ""
    Public [AGGREXCLUDE] As String = ""
    Public [AGGRGEN] As String = ""
    Public [CALLATE] As String = ""
    Public [ELTUID] As String = ""
    Public [EXOT] As String = ""
    Public [MEFAC] As String = "0000000000"
    Public [O1FLG] As String = ""
    Public [O2FLG] As String = ""
    Public [OPER1] As String = ""
    Public [OPER2] As String = ""
    Public [OPERA] As String = ""
    Public [SIMPL] As String = ""
    Public [STEPNR] As String = ""
    Public [WHFAC] As String = "0000000000"
  End Class

  Public Class RSZ_X_CALCTable
    Inherits RowTable(Of RSZ_X_CALC)
  End Class

  Public Class RSZ_X_CEL
    Public [CELLTP] As String = ""
    Public [ELTUID] As String = ""
    Public [MEMUID1] As String = ""
    Public [MEMUID2] As String = ""
  End Class

  Public Class RSZ_X_CELTable
    Inherits RowTable(Of RSZ_X_CEL)
  End Class

  Public Class RSZ_X_COBPRO
    Public [AGGRCHA] As String = ""
    Public [AGGREXC] As String = ""
    Public [AGGRGEN] As String = ""
    Public [ATTRIBFL] As String = ""
    Public [CHABASNM] As String = ""
    Public [CHACONST] As String = ""
    Public [CHANAV] As String = ""
    Public [CHAPRSNT] As String = ""
    Public [CHASEL] As String = ""
    Public [CMPSTA] As String = ""
    Public [DECIMALS] As String = ""
    Public [DIMENSION] As String = ""
    Public [F4DEFAULT] As String = ""
    Public [F4QUERYEXEC] As String = ""
    Public [GISATTRINM] As String = ""
    Public [GISTP] As String = ""
    Public [HIESTRTIMEDEP] As String = ""
    Public [HIETABFL] As String = ""
    Public [HIETIMEDEP] As String = ""
    Public [HIEVERFL] As String = ""
    Public [INTTP] As String = ""
    Public [IOBJNM] As String = ""
    Public [IOBJTP] As String = ""
    Public [KYFDECIM] As String = ""
    Public [KYFPRSNT] As String = ""
    Public [KYFTP] As String = ""
    Public [LOWERCASE] As String = ""
    Public [NOVALFL] As String = ""
    Public [SIDMONFL] As String = ""
    Public [TXTLG] As String = ""
    Public [TXTLGFL] As String = ""
    Public [TXTMDFL] As String = ""
    Public [TXTSH] As String = ""
    Public [TXTSHFL] As String = ""
    Public [VAREXIST] As String = ""
  End Class

  Public Class RSZ_X_COBPROTable
    Inherits RowTable(Of RSZ_X_COBPRO)
  End Class

  Public Class RSZ_X_COMPDIR
    Public [ACCESS] As String = ""
    Public [CHANGED_WITH] As String = ""
    Public [COMPDIM] As String = ""
    Public [COMPID] As String = ""
    Public [COMPUID] As String = ""
    Public [CREATEDDAT] As String = ""
    Public [CREATEDTIM] As String = ""
    Public [NOT_CHANGED] As String = ""
    Public [OBJSTAT] As String = ""
    Public [OWNER] As String = ""
    Public [TIMESTMP] As String = ""
    Public [TSTPDAT] As String = ""
    Public [TSTPNM] As String = ""
    Public [TSTPTIM] As String = ""
    Public [VERSION] As String = ""
  End Class

  Public Class RSZ_X_COMPDIRTable
    Inherits RowTable(Of RSZ_X_COMPDIR)
  End Class

  Public Class RSZ_X_COMPIC
    Public [COMPUID] As String = ""
    Public [FOLDER] As String = ""
    Public [GENUNIID] As String = ""
    Public [INFOCUBE] As String = ""
  End Class

  Public Class RSZ_X_COMPICTable
    Inherits RowTable(Of RSZ_X_COMPIC)
  End Class

  Public Class RSZ_X_DIMET
    Public [DIMENSION] As String = ""
    Public [TXTLG] As String = ""
  End Class

  Public Class RSZ_X_DIMETTable
    Inherits RowTable(Of RSZ_X_DIMET)
  End Class

  Public Class RSZ_X_ELTATTR
    Public [ATTRINM] As String = ""
    Public [ATTRUID] As String = ""
    Public [ELTUID] As String = ""
    Public [HIDDEN] As String = ""
    Public [IOBJNM] As String = ""
    Public [IOBJPRSNT] As String = ""
    Public [POSIT] As String = ""
  End Class

  Public Class RSZ_X_ELTATTRTable
    Inherits RowTable(Of RSZ_X_ELTATTR)
  End Class

  Public Class RSZ_X_ELTDIR
    Public [DEFAULTHINT] As String = ""
    Public [DEFAULTHINTFLAG] As String = ""
    Public [DEFAULTTEXT] As String = ""
    Public [DEFTP] As String = ""
    Public [DELETED] As String = ""
    Public [ELTUID] As String = ""
    Public [ISCELL] As String = ""
    Public [MAPNAME] As String = ""
    Public [REUSABLE] As String = ""
    Public [SUBDEFTP] As String = ""
    Public [TRKORR] As String = ""
    Public [TXTLG] As String = ""
    Public [TXTSH] As String = ""
  End Class

  Public Class RSZ_X_ELTDIRTable
    Inherits RowTable(Of RSZ_X_ELTDIR)
  End Class

  Public Class RSZ_X_ELTPRIO
    Public [COMPUID] As String = ""
    Public [ELTUID] As String = ""
    Public [NUM_SCALE] As String = ""
    Public [NUM_PREC] As String = ""
    Public [TCUR] As String = ""
    Public [CTTNM] As String = ""
    Public [SIGNINV] As String = ""
    Public [EMPHASIS] As String = ""
    Public [FORMULACOLLSN] As String = ""
    Public [PLEVEL] As String = ""
    Public [CUMUL] As String = ""
    Public [LAGGR] As String = ""
  End Class

  Public Class RSZ_X_ELTPRIOTable
    Inherits RowTable(Of RSZ_X_ELTPRIO)
  End Class

  Public Class RSZ_X_ELTPRIO_2
    Public [COMPUID] As String = ""
    Public [ELTUID] As String = ""
    Public [INPUT_MODE] As String = ""
    Public [UOMNM] As String = ""
    Public [DISAGGR] As String = ""
  End Class

  Public Class RSZ_X_ELTPRIO_2Table
    Inherits RowTable(Of RSZ_X_ELTPRIO_2)
  End Class

  Public Class RSZ_X_ELTPROP
    Public [ACTUALDATA] As String = ""
    Public [ACTUALDATAFLAG] As String = ""
    Public [ADDNLS] As String = ""
    Public [ADDNLSFLAG] As String = ""
    Public [ALEAFNODSP] As String = ""
    Public [BORURL] As String = ""
    Public [CONSTSEL] As String = ""
    Public [CTTNM] As String = ""
    Public [CUMUL] As String = ""
    Public [DATETO] As String = ""
    Public [DATETOFLAG] As String = ""
    Public [DOKUURL] As String = ""
    Public [DRILLSTATE] As String = ""
    Public [DRILLSTATE_EXEC] As String = ""
    Public [ELTUID] As String = ""
    Public [EMPHASIS] As String = ""
    Public [EQSUPPORT] As String = ""
    Public [FLAT_LIST] As String = ""
    Public [FORMULACOLLSN] As String = ""
    Public [HANASUPPORT] As String = ""
    Public [HIDDEN] As String = ""
    Public [HIENM] As String = ""
    Public [HIENMFLAG] As String = ""
    Public [HIERCOLS] As String = ""
    Public [HIERCOLSLEVEL] As String = ""
    Public [HIERROWS] As String = ""
    Public [HIERROWSLEVEL] As String = ""
    Public [HIER_DIS] As String = ""
    Public [HIETXTLG] As String = ""
    Public [HRY_ACTIVE] As String = ""
    Public [HRY_NODE_POSIT] As String = ""
    Public [HS_DIR] As String = ""
    Public [HS_OBJ] As String = ""
    Public [HS_TYP] As String = ""
    Public [INIVIEW_PRIO] As String = ""
    Public [INPUT_MODE] As String = ""
    Public [IOBJPRSNT] As String = ""
    Public [IS_EMPTY] As String = ""
    Public [KEYDATE] As String = ""
    Public [KEYDATEFLAG] As String = ""
    Public [LAGGR_DIR] As String = ""
    Public [MA_POSIT] As String = "0"
    Public [MA_READ_MODE] As String = ""
    Public [MA_S_OBJ] As String = ""
    Public [NOMULTTXT] As String = ""
    Public [NOSTYLES] As String = ""
    Public [NOSUMS] As String = ""
    Public [NOZERO] As String = ""
    Public [NSUBR] As String = ""
    Public [NUM_PREC] As String = ""
    Public [NUM_SCALE] As String = ""
    Public [ODATASUPPORT] As String = ""
    Public [PARENT] As String = ""
    Public [PLEVEL] As String = ""
    Public [PROPVERS] As String = ""
    Public [RFCSUPPORT] As String = ""
    Public [SHOWFORMATS] As String = ""
    Public [SIGNINV] As String = ""
    Public [SIGNPRSNT] As String = ""
    Public [SPOC] As String = ""
    Public [STRMEM_CUMUL] As String = ""
    Public [STRMEM_DIS] As String = ""
    Public [STRMEM_DISREF] As String = ""
    Public [STRMEM_LAGGR] As String = ""
    Public [STRMEM_PLEVEL] As String = ""
    Public [STRT_LVL] As String = ""
    Public [SUMPOSIT] As String = ""
    Public [SWITCHID] As String = ""
    Public [S_DIR] As String = ""
    Public [S_OBJ] As String = ""
    Public [S_TYP] As String = ""
    Public [TCUR] As String = ""
    Public [TCURFLAG] As String = ""
    Public [THJT] As String = ""
    Public [TUOM] As String = ""
    Public [TUOMFLAG] As String = ""
    Public [UOMNM] As String = ""
    Public [VERSION] As String = ""
    Public [VERSIONFLAG] As String = ""
    Public [ZEROPRSNT] As String = ""
    Public [ZEROSTRING] As String = ""
  End Class

  Public Class RSZ_X_ELTPROPTable
    Inherits RowTable(Of RSZ_X_ELTPROP)
  End Class

  Public Class RSZ_X_ELTTASK
    Public [ELTUID] As String = ""
    Public [TASK] As String = ""
  End Class

  Public Class RSZ_X_ELTTASKTable
    Inherits RowTable(Of RSZ_X_ELTTASK)
  End Class

  ''' <summary>
  ''' This row type has no fields in this stub, so its rows carry no data, whereas a structure in
  ''' the back end's dictionary always has at least one component.
  ''' </summary>
  Public Class RSZ_X_ELTTXT_UI
  End Class

  Public Class RSZ_X_ELTTXT_UITable
    Inherits RowTable(Of RSZ_X_ELTTXT_UI)
  End Class

  Public Class RSZ_X_ELTXREF
    Public [FLAT_POSN] As String = "0000000000"
    Public [LAYTP] As String = ""
    Public [OPTIONAL] As String = ""
    Public [POSN] As String = "0000000000"
    Public [SELTUID] As String = ""
    Public [TELTUID] As String = ""
  End Class

  Public Class RSZ_X_ELTXREFTable
    Inherits RowTable(Of RSZ_X_ELTXREF)
  End Class

  Public Class RSZ_X_HIER_INFO
    Public [ALEAFNODCH] As String = ""
    Public [ALEAFNODSP] As String = ""
    Public [DATETO] As String = ""
    Public [HIENM] As String = ""
    Public [HIETXTLG] As String = ""
    Public [HRY_NODE_POSIT] As String = ""
    Public [IOBJNM] As String = ""
    Public [NORESTNODES] As String = ""
    Public [SPOC] As String = ""
    Public [STRT_LVL] As String = ""
    Public [VERSION] As String = ""
  End Class

  Public Class RSZ_X_HIER_INFOTable
    Inherits RowTable(Of RSZ_X_HIER_INFO)
  End Class

  Public Class RSZ_X_INFOPROV_CAPABILITIES
    Public [SHEET_EXIST] As String = ""
    Public [FILTER_EXIST] As String = ""
    Public [INPUT_ALLOWED] As String = ""
  End Class

  Public Class RSZ_X_INFOPROV_CAPABILITIESTable
    Inherits RowTable(Of RSZ_X_INFOPROV_CAPABILITIES)
  End Class

  Public Class RSZ_X_IOBJ_CMP
    Public [IOBJNM] As String = ""
    Public [IOBJCMP] As String = ""
  End Class

  Public Class RSZ_X_IOBJ_CMPTable
    Inherits RowTable(Of RSZ_X_IOBJ_CMP)
  End Class

  Public Class RSZ_X_IOBJ_HIE
    Public [NODEID] As String = ""
    Public [PARENTID] As String = ""
    Public [NODETYPE] As String = ""
    Public [NODENAME] As String = ""
    Public [TXTLG] As String = ""
  End Class

  Public Class RSZ_X_IOBJ_HIETable
    Inherits RowTable(Of RSZ_X_IOBJ_HIE)
  End Class

  Public Class RSZ_X_OPERATOR
    Public [ARGCOUNT] As String = ""
    Public [ASSOCIATIV] As String = ""
    Public [FUNCTION_FLAG] As String = ""
    Public [HIDDEN] As String = ""
    Public [OPERATOR] As String = ""
    Public [OPGROUP] As String = ""
    Public [PRIORITY] As String = ""
    Public [TXTLG] As String = ""
  End Class

  Public Class RSZ_X_OPERATORTable
    Inherits RowTable(Of RSZ_X_OPERATOR)
  End Class

  Public Class RSZ_X_RANGE
    Public [ALERTLEVEL] As String = ""
    Public [ATTRINM] As String = ""
    Public [CHAPRSNT] As String = ""
    Public [DATETO] As String = ""
    Public [DATETOFLAG] As String = ""
    Public [ELTUID] As String = ""
    Public [ENUM] As String = ""
    Public [FACIOBJNM] As String = ""
    Public [FACTOR] As String = ""
    Public [FACTORTYPE] As String = ""
    Public [HIENM] As String = ""
    Public [HIENMFLAG] As String = ""
    Public [HIETXTLG] As String = ""
    Public [HIGH] As String = ""
    Public [HIGHFLAG] As String = ""
    Public [HIGHTXTLG] As String = ""
    Public [IOBJNM] As String = ""
    Public [LOW] As String = ""
    Public [LOWFLAG] As String = ""
    Public [LOWTXTLG] As String = ""
    Public [MEEHT] As String = ""
    Public [OPT] As String = ""
    Public [SELTP] As String = ""
    Public [SHIFTHIGH] As String = ""
    Public [SHIFTLOW] As String = ""
    Public [SIGN] As String = ""
    Public [SOTP] As String = ""
    Public [TERM] As String = ""
    Public [THJT] As String = ""
    Public [VERSION] As String = ""
    Public [VERSIONFLAG] As String = ""
    Public [WAERS] As String = ""
  End Class

  Public Class RSZ_X_RANGETable
    Inherits RowTable(Of RSZ_X_RANGE)
  End Class

  Public Class RSZ_X_SELECT
    Public [ACTIVE] As String = ""
    Public [CONIOBJNM] As String = ""
    Public [CONSTSEL] As String = ""
    Public [CONTYPE] As String = ""
    Public [ELTUID] As String = ""
    Public [EXCABSREL] As String = ""
    Public [EXC_BEF_LISTCALC] As String = ""
    Public [EXC_DISP_TUPLE] As String = ""
    Public [EXC_NO_DISP_CELL] As String = ""
    Public [IOBJNM] As String = ""
    Public [SORT] As String = ""
    Public [SORT_SELSTATE] As String = ""
    Public [SOTP] As String = ""
  End Class

  Public Class RSZ_X_SELECTTable
    Inherits RowTable(Of RSZ_X_SELECT)
  End Class

  Public Class RSZ_X_TREECONTENT
    Public [TECHNAME] As String = ""
    Public [TEXT] As String = ""
    Public [RBKEY] As String = ""
    Public [HIDDEN] As String = ""
    Public [TEXT_FROM] As String = ""
    Public [TECHNAME_FROM] As String = ""
    Public [TEXT_TO] As String = ""
    Public [TECHNAME_TO] As String = ""
  End Class

  Public Class RSZ_X_TREECONTENTTable
    Inherits RowTable(Of RSZ_X_TREECONTENT)
  End Class

  Public Class RSZ_X_UID_SERVER
    Public [VIRTUAL] As String = ""
    Public [ACTUAL] As String = ""
  End Class

  Public Class RSZ_X_UID_SERVERTable
    Inherits RowTable(Of RSZ_X_UID_SERVER)
  End Class

  Public Class RSZ_X_VAR
    Public [AS_BOOLEAN] As String = ""
    Public [ATTRINM] As String = ""
    Public [COMPID] As String = ""
    Public [CONTEXT_FREE] As String = ""
    Public [DATETO] As String = ""
    Public [DYNCHANGE] As String = ""
    Public [ENTRYTP] As String = ""
    Public [FLAGLH] As String = ""
    Public [FLAGR] As String = ""
    Public [FLENGTH] As String = "0000"
    Public [FOFFSET] As String = "0000"
    Public [HIENM] As String = ""
    Public [HIGH] As String = ""
    Public [HIGHTXTLG] As String = ""
    Public [INFOCUBE] As String = ""
    Public [IOBJNM] As String = ""
    Public [LOW] As String = ""
    Public [LOWTXTLG] As String = ""
    Public [MEEHT] As String = ""
    Public [MEFAC] As String = "0000000000"
    Public [MWKZ] As String = ""
    Public [OPT] As String = ""
    Public [PERSON] As String = ""
    Public [QUERYNM] As String = ""
    Public [REFERENCE_ACTION] As String = ""
    Public [REFERENCE_UID] As String = ""
    Public [SIGN] As String = ""
    Public [TLENGTH] As String = "0000"
    Public [TSTPNM] As String = ""
    Public [USE_STARTVIEW] As String = ""
    Public [VARINPUT] As String = ""
    Public [VARTYP] As String = ""
    Public [VARUNIID] As String = ""
    Public [VERSION] As String = ""
    Public [VNAM] As String = ""
    Public [VPARSEL] As String = ""
    Public [VPROCTP] As String = ""
    Public [WAERS] As String = ""
    Public [WHFAC] As String = "0000000000"
  End Class

  Public Class RSZ_X_VARTable
    Inherits RowTable(Of RSZ_X_VAR)
  End Class

  Public Class RSZ_X_WHERE_USED_INFO
    Public [GUID] As String = ""
    Public [TYPE] As String = ""
    Public [TYPE_TEXT] As String = ""
    Public [TECHNAME] As String = ""
    Public [TEXT] As String = ""
  End Class

  Public Class RSZ_X_WHERE_USED_INFOTable
    Inherits RowTable(Of RSZ_X_WHERE_USED_INFO)
  End Class

End Namespace

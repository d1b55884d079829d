Option Explicit On
Option Strict On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl.Log
Imports com.sap.bi.et.Communication.RZX0

Friend MustInherit Class QDbInfoObject
    Inherits QDbNamedObject

#Region "member variables"

    Protected pInfoObjectType As QDeInfoObjectType
    Protected pInternalAbapType As QDeInternalAbapType
    ''' <summary>
    ''' Nothing means the object is its own base: pBaseInfoObject then answers Me, while
    ''' BaseInfoObject answers Nothing.
    ''' </summary>
    Private mBaseInfoObject As QDbInfoObject
    ''' <summary>
    ''' True for objects that exist only on the client; FromTable clears it, so objects that only
    ''' went through Create stay local.
    ''' </summary>
    Protected pIsLocal As Boolean = True
    Protected pIsTechnical As Boolean = False
    ''' <summary>
    ''' Set only by FromTable, which marks an object filled from a backend row.
    ''' </summary>
    Protected pIsDeSerialized As Boolean = False
#End Region

#Region "construktor"

    ''' <summary>
    ''' A pooled instance is returned as it is, and the requested type is neither checked nor
    ''' written to it. Nil and the characteristic-like types produce a QDbCharacteristic, and the
    ''' key figure kinds produce a QDbKeyFigure. Attribute stops in the debugger, and any other type
    ''' fails an assertion; both of those leave the result as Nothing.
    ''' </summary>
    Friend Shared Function Create(ByVal iInfoObjectName As String, _
        ByVal iInfoObjectType As QDeInfoObjectType) As QDbInfoObject

        'return from pool
        Dim lResult As QDbInfoObject
        lResult = QDgGlobal.InfoObjects(iInfoObjectName)
        If lResult Is Nothing Then
            'Only for dynamically created infoobject
            Select Case iInfoObjectType
                Case QDeInfoObjectType.Nil
                    lResult = QDbCharacteristic.Create(iInfoObjectName)
                Case QDeInfoObjectType.Characteristic, _
                        QDeInfoObjectType.Time, QDeInfoObjectType.DataPackage, QDeInfoObjectType.Unit, QDeInfoObjectType.Meta
                    lResult = QDbCharacteristic.Create(iInfoObjectName)
                Case QDeInfoObjectType.KeyFigure, _
                        QDeInfoObjectType.CalculatedKeyFigures, QDeInfoObjectType.RestrictedKeyFigures
                    lResult = QDbKeyFigure.Create(iInfoObjectName)
                Case QDeInfoObjectType.Attribute
                    'should be unknown for datasources and characs (only for keyfigures)
                    Debugger.Break()
                Case Else
                    com.sap.bi.et.common.appl.Log.Trace.Assert(False, "No iInfoObjectType")
            End Select
            ' Skipped for the Attribute and unknown-type branches, so Nothing is returned without
            ' a name or type.
            If lResult IsNot Nothing Then
                lResult._Name = iInfoObjectName
                lResult.pInfoObjectType = iInfoObjectType
            End If
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Passes quietly when the pooled object's runtime type equals iType or derives from it.
    ''' Otherwise it throws a QDxInfoObjectException whose message and InfoObjectName carry the
    ''' object's name.
    ''' </summary>
    Protected Shared Function CreateTypeCheck(ByVal iInfoObject As QDbInfoObject, _
                                              ByVal iType As Type) As Boolean
        Dim lResult As Boolean
        Dim lTypeFromPool As Type = iInfoObject.GetType()

        'check for equality of the infoobject type and requested subtype
        'e.g. QDbCharacteristic and QDbAttribute
        If lTypeFromPool IsNot iType Then
            If lTypeFromPool.IsSubclassOf(iType) = False Then
                Dim lException As QDxInfoObjectException
                lException = New QDxInfoObjectException(String.Format( _
                    "InfoObject {0} is of type {1}, requested type is {2}!", iInfoObject.Name, _
                    iInfoObject.GetType().Name, iType.Name) _
                    )
                lException.InfoObjectName = iInfoObject.Name.Value
                Throw lException
            End If
        End If

        Return lResult
    End Function

#End Region

#Region "Public methods"

#Region "Properties"

    Public ReadOnly Property InternalAbapType() As QDeInternalAbapType
        Get
            Return Me.pInternalAbapType
        End Get
    End Property

#End Region

#End Region

#Region "Friend methods"

#Region "Properties"

    ''' <summary>
    ''' The getter never yields Nothing because it falls back to Me. The setter stores whatever it
    ''' is given, including Nothing, which restores that fallback.
    ''' </summary>
    Protected Overridable Property pBaseInfoObject() As QDbInfoObject
        Get
            If Me.mBaseInfoObject Is Nothing Then
                Return Me
            Else
                Return Me.mBaseInfoObject
            End If
        End Get
        Set(ByVal Value As QDbInfoObject)
            mBaseInfoObject = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike pBaseInfoObject, returns the raw field, so it is Nothing when no base has been set.
    ''' </summary>
    Public ReadOnly Property BaseInfoObject() As QDbInfoObject

        Get
            Return Me.mBaseInfoObject
        End Get

    End Property

    Public Overridable ReadOnly Property InfoObjectType() As QDeInfoObjectType
        Get
            Return Me.pInfoObjectType
        End Get
    End Property

    Public ReadOnly Property IsLocal() As Boolean
        Get
            Return Me.pIsLocal
        End Get
    End Property

    Public ReadOnly Property IsTechnical() As Boolean
        Get
            Return Me.pIsTechnical
        End Get
    End Property

    Public ReadOnly Property IsDeSerialized() As Boolean
        Get
            Return Me.pIsDeSerialized
        End Get
    End Property

#End Region

    Friend Overridable Sub FromTable(ByVal isInfoObject As RSZ_X_COBPRO, ByVal itCompound As RSZ_X_IOBJ_CMPTable)

        Me._Name = isInfoObject.IOBJNM

        ' Prefers the long text and uses the short text only when the long text is empty.
        Me.Text.Value = isInfoObject.TXTLG
        If Me.Text.Value = "" Then
            Me.Text.Value = isInfoObject.TXTSH
        End If
        'Necessary for RSZ_X_IOBJ_EXT/01KYFNM line to remove information about units from "title" in querydesigner.
        If (Me.Name.Value <> "1KYFNM") Then
            Me.pInfoObjectType = QDgEnum.ToInfoObjectType(isInfoObject.IOBJTP)
        End If
        Me.pInternalAbapType = QDgEnum.ToInternalAbapType(isInfoObject.INTTP)

        ' The base is resolved by looking CHABASNM up in the pool, so the base object must already
        ' be pooled for the link to be made.
        Me.pBaseInfoObject = QDgGlobal.InfoObjects(isInfoObject.CHABASNM)
        If Me.pBaseInfoObject Is Nothing Then
            Me.pBaseInfoObject = Me
        End If

        ' After this, IsLocal is False and IsDeSerialized is True.
        pIsLocal = False
        IsReloaded = True
        Me.pIsDeSerialized = True
    End Sub

#End Region

#Region "Protected methods"

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Only ObjectName is answered from the text pool here; every other description type goes to
    ''' the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("167", "InfoObject")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Copy is enabled first, and the base still runs afterwards on the same ByRef result and may
    ''' change it.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "Copy"
                'AP 703500
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case Else
                'nothing
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

#End Region

End Class

' Models one characteristic: its values, attributes, variables and compound characteristics, which
' it fills from server metadata and turns into tree views. Instances are shared through the global
' InfoObjects registry, so Create returns the one already registered under a name. A
' characteristic may point to a base characteristic. Values and attributes are then read from the
' end of that base chain, and variables are merged from its own list and the base's. Loading is
' lazy: FromTable records which kinds of content exist, and the Get methods fetch from the server
' only when the content exists and is not yet loaded or a reload is asked for.
Imports com.sap.bi.et.Communication

Friend Class QDbCharacteristic
    Inherits QDbInfoObject
    Implements IQDPropertiesCharacteristic

    ''' <summary>
    ''' Own value collection. It is used only on a base characteristic; on a derived one FromTable
    ''' points its ReferencedCollection at the base's values.
    ''' </summary>
    Private mValues As New QDcValue(Me, "QDbCharacteristic-Values")
    Private mAttributes As New QDcAttributeMeta(Me, "QDbCharacteristic-Attributes")
    ''' <summary>
    ''' Compound characteristics. They come only from FromTable and are shown as dependencies in
    ''' ToDisplayDetail.
    ''' </summary>
    Private mCompounds As New QDcCharacteristic("QDbCharacteristic-Compounds")
    ''' <summary>
    ''' Variables defined on this characteristic itself. Its RedisplayNecessary event rebuilds the
    ''' merged list through RedisplayNecessaryHandler.
    ''' </summary>
    Protected WithEvents pVariables As New QDcVariable(Me, QDeInfoObjectType.Variable, "QDbCharacteristic-Variables")
    ''' <summary>
    ''' Merged list: own variables first, then the base's. Derived characteristics return it from
    ''' Variables, and the detail view always shows it.
    ''' </summary>
    Private mVariablesAll As New QDcVariable(Me, QDeInfoObjectType.Variable, "QDbCharacteristic-VariablesAll")
    Protected pVariablesExist As Boolean
    Private mAttributesExist As Boolean
    Protected pValuesExist As Boolean
    Friend ValuesOrdered As Boolean
    Friend HierarchiesExist As Boolean
    Friend HierarchiesVersionDependent As Boolean
    Friend HierarchiesTimeDependent As Boolean
    Friend HierarchiesStructureTimeDependent As Boolean
    Friend HierarchiesJoinable As Boolean
    Friend LongTextExist As Boolean
    Friend MediumTextExist As Boolean
    Friend ShortTextExist As Boolean
    Friend NavigationMode As QDeNavigationMode
    Friend SelectionMode As QDeSelectionMode
    ''' <summary>
    ''' A value other than Nothing here makes IsHidden true, so the header is disposed instead of
    ''' displayed.
    ''' </summary>
    Friend ConstantValue As QDbValue                    ' Constant value for ranges processing
    Private mValuePresentation As New QDpValuePresentation(Me)
    Private mValuePresentationText As New QDpValuePresentationText(Me)
    Friend GisType, GisAttributeName As String
    Friend LowerCaseAllowed As Boolean
    Friend CompoundState As QDeCompoundState
    Friend CompoundValue As QDbValue        ' Value to overwrite
    Private mF4QueryDesign As New QDpMemberAccessMode(Me, "F4QueryDesign")
    Private mF4QueryExec As New QDpMemberAccessMode(Me, "F4QueryExec")

    'Members used for initial creation of the query
    Protected pSuppressVariablesUpdate As Boolean = False

    ''' <summary>
    ''' Protected, so instances come from Create. Registering in the global registry at the end lets
    ''' later Create calls with the same name return this object.
    ''' </summary>
    Protected Sub New(ByVal iName As String)
        MyBase.New()
        _Name = iName
        pIconId = QDgConstants.IconId.CharacteristicActive
        mAttributes.Text = _Text(QDgGlobal.TextPool("072", "Attributes"))
        mVariablesAll.Text = _Text(QDgGlobal.TextPool("073", "Variables"))
        mValues.Text = _Text(QDgGlobal.TextPool("074", "Values"))
        QDgGlobal.InfoObjects.Add(Me, False)
    End Sub

    ''' <summary>
    ''' Looks up the name in the registry and builds a new characteristic only when none is found.
    ''' CreateTypeCheck is applied to the found or new object before the cast to QDbCharacteristic.
    ''' </summary>
    Public Shared Function Create(ByVal iInfoObjectName As String) As QDbCharacteristic
        Dim aCHAR = QDgGlobal.InfoObjects(iInfoObjectName)
        If aCHAR Is Nothing Then
            aCHAR = New QDbCharacteristic(iInfoObjectName)
        End If
        QDbInfoObject.CreateTypeCheck(aCHAR, GetType(QDbCharacteristic))
        Return CType(aCHAR, QDbCharacteristic)
    End Function

    ''' <summary>
    ''' Returns the existing value with the same name and ignores iText in that case. Otherwise it
    ''' creates a value and adds it to Values, which on a derived characteristic is the base's
    ''' collection.
    ''' </summary>
    Public Overridable Function CreateValue(ByVal iName As String, ByVal iText As String) As QDbValue
        If Values.Contains(iName) Then
            CreateValue = Values(iName)
        Else
            CreateValue = New QDbValue(Me, iName, iText)
            Values.Add(CreateValue, False)
        End If
    End Function

    Public ReadOnly Property IsHidden() As Boolean Implements IQDPropertiesCharacteristic.IsHidden
        Get
            ' Hidden when a constant value is set, or when selection and navigation are both
            ' NotAllowed; one NotAllowed mode alone does not hide it.
            IsHidden = ConstantValue IsNot Nothing OrElse _
                (SelectionMode = QDeSelectionMode.NotAllowed AndAlso _
                NavigationMode = QDeNavigationMode.NotAllowed)
        End Get
    End Property

    Public ReadOnly Property IsDateCharacteristic() As Boolean
        Get
            ' Matches only these two exact names and does not consult the base chain.
            IsDateCharacteristic = (Name.Value = "0DATE" OrElse Name.Value = "0CALDAY")
        End Get
    End Property
    Public ReadOnly Property IsBaseCharacteristic() As Boolean
        Get
            Dim aBaseCharacteristic = BaseCharacteristic
            ' Counts as a base when it has no base or is its own base. The delegating members
            ' below stop at such an object.
            IsBaseCharacteristic = (aBaseCharacteristic Is Nothing OrElse (aBaseCharacteristic Is Me))
        End Get
    End Property

    Public Overrides ReadOnly Property InfoObjectType() As QDeInfoObjectType
        Get
            ' An unset type (Nil) falls back to Characteristic.
            If pInfoObjectType = QDeInfoObjectType.Nil Then
                InfoObjectType = QDeInfoObjectType.Characteristic
            Else
                InfoObjectType = pInfoObjectType
            End If
        End Get
    End Property
    ''' <summary>
    ''' Recurses up the base chain until a base characteristic is reached, so every derived
    ''' characteristic shares that one value collection.
    ''' </summary>
    Protected Function ValuesGet() As QDcValue
        If IsBaseCharacteristic Then
            Return mValues
        Else
            Return BaseCharacteristic.ValuesGet()
        End If
    End Function
    Friend ReadOnly Property Values() As QDcValue
        Get
            Return ValuesGet()
        End Get
    End Property
    ''' <summary>
    ''' Same chain walk as ValuesGet, for the attribute metadata.
    ''' </summary>
    Protected Function AttributesGet() As QDcAttributeMeta
        If IsBaseCharacteristic Then
            Return mAttributes
        Else
            Return BaseCharacteristic.AttributesGet()
        End If
    End Function
    Friend ReadOnly Property Attributes() As QDcAttributeMeta
        Get
            Return AttributesGet()
        End Get
    End Property
    Friend ReadOnly Property Compounds() As QDcCharacteristic
        Get
            Return mCompounds
        End Get
    End Property
    Private Function BaseVariablesExist() As Boolean
        Return BaseCharacteristic.VariablesExist
    End Function
    ''' <summary>
    ''' A derived characteristic has variables if it defines its own or if any ancestor has them.
    ''' </summary>
    Friend ReadOnly Property VariablesExist() As Boolean
        Get
            If IsBaseCharacteristic Then
                VariablesExist = pVariablesExist
            Else
                VariablesExist = pVariablesExist OrElse BaseVariablesExist()
            End If
        End Get
    End Property
    Private Function BaseAttributesExist() As Boolean
        Return BaseCharacteristic.AttributesExist
    End Function
    Friend ReadOnly Property AttributesExist() As Boolean
        Get
            If IsBaseCharacteristic Then
                ' On a base, attributes exist if FromTable flagged them or if any were added
                ' since.
                AttributesExist = mAttributesExist OrElse (mAttributes.Count > 0)
            Else
                AttributesExist = BaseAttributesExist()
            End If
        End Get
    End Property
    Private Function BaseValuesExist() As Boolean
        Return BaseCharacteristic.ValuesExist
    End Function
    ''' <summary>
    ''' Unlike VariablesExist, a derived characteristic ignores its own flag here and takes only the
    ''' base's answer.
    ''' </summary>
    Friend ReadOnly Property ValuesExist() As Boolean
        Get
            If IsBaseCharacteristic Then
                ValuesExist = pValuesExist
            Else
                ValuesExist = BaseValuesExist()
            End If
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the merged variable list, own entries first, then the base's. Loaded and the
    ''' InfoProvider expanded state are saved before Clear and restored after EndInit, so the
    ''' rebuilt list keeps the state it had. Nothing happens while pSuppressVariablesUpdate is True.
    ''' </summary>
    Protected Sub VariablesUpdate(ByVal iReload As Boolean)
        If Not pSuppressVariablesUpdate Then
            Dim aLoaded, aExpanded As Boolean
            aLoaded = mVariablesAll.Loaded
            aExpanded = mVariablesAll.Expanded(QDeAreaType.InfoProvider)
            mVariablesAll.BeginInit()
            mVariablesAll.Clear()
            mVariablesAll.AddRange(pVariables, False)
            If Not IsBaseCharacteristic Then
                mVariablesAll.AddRange(BaseCharacteristic.Variables, True)
            End If
            mVariablesAll.EndInit()
            mVariablesAll.Loaded = aLoaded
            mVariablesAll.Expanded(QDeAreaType.InfoProvider) = aExpanded
        End If
    End Sub
    ''' <summary>
    ''' On a derived characteristic every read rebuilds the merged list before returning it.
    ''' </summary>
    Public ReadOnly Property Variables() As QDcVariable
        Get
            If IsBaseCharacteristic Then
                Variables = pVariables
            Else
                VariablesUpdate(False)
                Variables = mVariablesAll
            End If
        End Get
    End Property
    ''' <summary>
    ''' Inserts into the own list only; unlike VariableAdd it neither sets pVariablesExist nor
    ''' rebuilds the merged list.
    ''' </summary>
    Public Sub VariablesAdd(ByVal iPosition As Integer, ByVal iVariable As QDbVariable)
        pVariables.Insert(iPosition, iVariable, False)
    End Sub
    ' get or set own or inherited characteristic member
    Public ReadOnly Property BaseCharacteristic() As QDbCharacteristic
        Get
            Return CType(pBaseInfoObject, QDbCharacteristic)
        End Get
    End Property
    ' get or set own or inherited characteristic member
    Protected Overrides Property pBaseInfoObject() As QDbInfoObject
        Get
            Return MyBase.pBaseInfoObject
        End Get
        Set(ByVal value As QDbInfoObject)
            With CType(MyBase.pBaseInfoObject, QDbCharacteristic)
                If Not IsBaseCharacteristic Then RemoveHandler .Variables.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
            End With
            With CType(value, QDbCharacteristic)
                MyBase.pBaseInfoObject = value
                If Not IsBaseCharacteristic Then AddHandler .Variables.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
            End With
        End Set
    End Property
    Public ReadOnly Property F4QueryDesign() As QDpMemberAccessMode Implements IQDPropertiesCharacteristic.F4QueryDesign
        Get
            Return mF4QueryDesign
        End Get
    End Property
    Public ReadOnly Property F4QueryDesignDefault() As String Implements IQDPropertiesCharacteristic.F4QueryDesignDefault
        Get
            Return "M"
        End Get
    End Property
    Public ReadOnly Property F4QueryExec() As QDpMemberAccessMode Implements IQDPropertiesCharacteristic.F4QueryExec
        Get
            Return mF4QueryExec
        End Get
    End Property
    Public ReadOnly Property F4QueryExecDefault() As String Implements IQDPropertiesCharacteristic.F4QueryExecDefault
        Get
            Return "M"
        End Get
    End Property
    ''' <summary>
    ''' On a base, the first attribute added raises a UsingOnly redisplay, since the node goes from
    ''' having no attributes to having some. A derived characteristic forwards the call up the
    ''' chain.
    ''' </summary>
    Public Sub AttributeAdd(ByVal iAttribute As QDbAttributeMeta)
        If IsBaseCharacteristic Then
            If Not AttributesExist Then OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
            mAttributes.Add(iAttribute, True)
            mAttributesExist = True
        Else
            BaseCharacteristic.AttributeAdd(iAttribute)
        End If
    End Sub
    ''' <summary>
    ''' On a base, the result is the current Loaded flag, and the server is queried only when
    ''' attributes are flagged and not loaded or a reload is asked for. A derived characteristic
    ''' asks its base and, on success, copies the base's attributes into its own collection, which
    ''' is the one ToDisplayDetail shows.
    ''' </summary>
    Public Function GetAttributes(ByVal iReload As Boolean) As Boolean
        If IsBaseCharacteristic Then
            GetAttributes = mAttributes.Loaded
            If mAttributesExist AndAlso (Not GetAttributes OrElse iReload) Then GetAttributes = LoadAttributes()
        Else
            GetAttributes = BaseCharacteristic.GetAttributes(iReload)
            If GetAttributes Then mAttributes.AddRange(BaseCharacteristic.Attributes, True)
        End If
        If GetAttributes Then
            mAttributes.Loaded = True
        End If
    End Function
    ''' <summary>
    ''' Values are fetched only when flagged as existing. The result is the Loaded flag, so a failed
    ''' first load returns False, while a failed reload still returns True.
    ''' </summary>
    Public Overridable Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean
        If IsBaseCharacteristic Then
            If pValuesExist AndAlso (Not Values.Loaded OrElse iReload) Then
                LoadValues()
            End If
            GetValues = Values.Loaded
        Else
            GetValues = BaseCharacteristic.GetValues(iReload)
        End If
    End Function
    ''' <summary>
    ''' On a derived characteristic, Variables.Loaded reads the merged list. Own variables are
    ''' loaded and appended to pVariables, the temporary collection is disposed, then each ancestor
    ''' loads in turn and the merged list is rebuilt. The result is True in every case.
    ''' </summary>
    Public Overridable Function GetVariables(ByVal iReload As Boolean) As Boolean
        If pVariablesExist AndAlso (Not Variables.Loaded OrElse iReload) Then
            Dim aVariables = QDbVariable.Load(Me, "1")
            If aVariables IsNot Nothing Then
                pVariables.AddRange(aVariables, True)
                aVariables.Dispose()
            End If
            Variables.Loaded = True
        End If
        If Not IsBaseCharacteristic Then BaseCharacteristic.GetVariables(iReload)
        VariablesUpdate(iReload)

        Return True
    End Function
    ''' <summary>
    ''' The new variable goes to the front of the own list and is also added to every ancestor
    ''' through the recursive call, then the merged list is rebuilt.
    ''' </summary>
    Public Overridable Function VariableAdd(ByVal iVariable As QDbVariable) As Boolean
        pVariablesExist = True
        pVariables.Insert(0, iVariable, True)
        If Not IsBaseCharacteristic Then BaseCharacteristic.VariableAdd(iVariable)
        VariablesUpdate(False)
        Return True
    End Function
    ''' <summary>
    ''' Fetches at most a limited number of values for the base characteristic's name, using the
    ''' first InfoProvider in the global list, so at least one must exist. The whole exchange and
    ''' the filling of Values run under ConnectionSync.
    ''' </summary>
    Public Overridable Function LoadValues() As Boolean
        Dim aRSZX_IPAR_VAL_GETTable = New RZX0.RSZX_IPAR_VAL_GETTable
        Dim aRSZX_ATTRINMTable = New RZX0.RSZX_ATTRINMTable
        Dim aRSZX_SELOPTTable = New RZX0.RSZX_SELOPTTable
        Dim aRSZX_EPAR_VAL_GETTable = New RZX0.RSZX_EPAR_VAL_GETTable
        Dim aRSZX_VALUESTable = New RZX0.RSZX_VALUESTable
        Dim aRSZX_cHAVLKEYTEXTTable = New RZX0.RSZX_CHAVLKEYTEXTTable
        Dim aRSZX_IPAR_VAL_GET = New RZX0.RSZX_IPAR_VAL_GET
        Dim aRSZX_SELOPT = New RZX0.RSZX_SELOPT
        Dim aErrorType As Integer

        SyncLock QDgGlobal.ConnectionSync
            'INFOOBJECT
            aRSZX_IPAR_VAL_GET.HANDLE = "0000"
            aRSZX_IPAR_VAL_GET.CHANM = BaseCharacteristic.Name.Value
            aRSZX_IPAR_VAL_GET.INFOCUBE = QDgGlobal.InfoProviders(0).Name.Value
            'Ermitteln des Beschreibungskontext (siehe Sfx RSZX00010056 0000005004 2007)
            aRSZX_IPAR_VAL_GET.CONTEXT = "03"
            aRSZX_IPAR_VAL_GETTable.Add(aRSZX_IPAR_VAL_GET)
            'SELOPT
            If aRSZX_IPAR_VAL_GET.CHANM <> "0CURRENCY" Then
                aRSZX_SELOPT.IOBJNM = "1ROWCOUNT"
                aRSZX_SELOPT.SIGN = "I"
                aRSZX_SELOPT.OPTION = "LE"
                aRSZX_SELOPT.LOW = "5000"
                aRSZX_SELOPTTable.Add(aRSZX_SELOPT)
            End If

            Dim aException As BExRfcException = Nothing
            Try
                CommunicationFactory.RZX0.rszxValuesGet(aRSZX_IPAR_VAL_GETTable, aRSZX_ATTRINMTable, aRSZX_SELOPTTable, aRSZX_EPAR_VAL_GETTable, aRSZX_VALUESTable, aRSZX_cHAVLKEYTEXTTable, aErrorType)
            Catch ex As BExRfcException
                aException = ex
                aErrorType = 20000
            End Try

            ' The collection is filled only when GetServerError returns True.
            If QDbMessageManager.GetServerError(aErrorType, aException, 1, "") Then
                With Values
                    .BeginInit()
                    For Each aRSZX_CHAVLKEYTEXT As RZX0.RSZX_CHAVLKEYTEXT In aRSZX_cHAVLKEYTEXTTable
                        Dim aValue As QDbValue
                        ' Existing values keep their object and get only the new text. New ones
                        ' take a special value type when this object is one of the two
                        ' translation-type meta characteristics.
                        If Values.Contains(aRSZX_CHAVLKEYTEXT.CHAVL_EXT_NC) Then
                            aValue = Values(aRSZX_CHAVLKEYTEXT.CHAVL_EXT_NC)
                            aValue.Text.Value = aRSZX_CHAVLKEYTEXT.TEXT
                        ElseIf Me Is QDmMetaBase.MetaTranslationTypeCurrency Then
                            aValue = New QDbValueTranslationTypeCurrency(Me, aRSZX_CHAVLKEYTEXT.CHAVL_EXT_NC, aRSZX_CHAVLKEYTEXT.TEXT)
                            .Add(aValue, False)
                        ElseIf Me Is QDmMetaBase.MetaTranslationTypeUnit Then
                            aValue = New QDbValueTranslationTypeUnit(Me, aRSZX_CHAVLKEYTEXT.CHAVL_EXT_NC, aRSZX_CHAVLKEYTEXT.TEXT)
                            .Add(aValue, False)
                        Else
                            aValue = New QDbValue(Me, aRSZX_CHAVLKEYTEXT.CHAVL_EXT_NC, aRSZX_CHAVLKEYTEXT.TEXT)
                            .Add(aValue, False)
                        End If
                        aValue.IsValueVisibile = QDeValueVisibilityFromAuthority.Display
                        ' The limit counts the whole collection, including values that existed
                        ' before. Starting empty with 800 returned rows, the loop stops right
                        ' after the 500th is added; with 500 already present it stops after the
                        ' first row.
                        If .Count >= 500 Then Exit For
                    Next
                    .Loaded = True
                    .EndInit()
                End With
            End If
        End SyncLock

        LoadValues = aErrorType = 0
    End Function
    ''' <summary>
    ''' Unlike LoadValues, this runs without ConnectionSync. Rows matching an existing attribute
    ''' update it in place; other rows build a new attribute owned by this characteristic. Each
    ''' attribute is filled from its row and raises a TextOnly redisplay.
    ''' </summary>
    Public Function LoadAttributes() As Boolean

        Dim aRSZ_X_ATTRIBUTESTable = New RZX0.RSZ_X_ATTRIBUTESTable
        Dim aRSZ_X_ATTRIBUTES As RZX0.RSZ_X_ATTRIBUTES
        Dim aAttribute As QDbAttributeMeta
        Dim aErrorType As Integer
        Dim aException As BExRfcException = Nothing
        aAttribute = Nothing
        Try
            CommunicationFactory.RZX0.rszxAttributesGet(BaseCharacteristic.Name.Value, "", aRSZ_X_ATTRIBUTESTable, aErrorType)
        Catch ex As BExRfcException
            aException = ex
            aErrorType = 20000
        End Try

        If QDbMessageManager.GetServerError(aErrorType, aException, 1, "") Then
            For Each aRSZ_X_ATTRIBUTES In aRSZ_X_ATTRIBUTESTable
                If Not mAttributes.Contains(aRSZ_X_ATTRIBUTES.ATTRINM) Then
                    aAttribute = New QDbAttributeMeta(Me, aRSZ_X_ATTRIBUTES.ATTRINM)
                Else
                    aAttribute = mAttributes(aRSZ_X_ATTRIBUTES.ATTRINM)
                End If
                aAttribute.FromTable(aRSZ_X_ATTRIBUTES)
                aAttribute.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
            Next

            mAttributes.Loaded = True
        End If
        LoadAttributes = aErrorType = 0
    End Function

    ''' <summary>
    ''' Applies the metadata row after the base class has applied it. Each child collection is
    ''' cleared and its Expander set from the matching existence flag, so the tree offers expansion
    ''' only where content can be loaded later.
    ''' </summary>
    Friend Overrides Sub FromTable(ByVal isInfoObject As RZX0.RSZ_X_COBPRO, ByVal itCompound As RZX0.RSZ_X_IOBJ_CMPTable)
        MyBase.FromTable(isInfoObject, itCompound)
        ' Meta-type objects always count as having variables, whatever the row says.
        pVariablesExist = QDgEnum.ToBoolean(isInfoObject.VAREXIST) Or InfoObjectType = QDeInfoObjectType.Meta
        mVariablesAll.Clear()
        mVariablesAll.Expander = pVariablesExist
        mAttributesExist = QDgEnum.ToBoolean(isInfoObject.ATTRIBFL)
        mAttributes.Clear()
        mAttributes.Expander = mAttributesExist
        ' The row flags the absence of values, hence the negation.
        pValuesExist = Not QDgEnum.ToBoolean(isInfoObject.NOVALFL)
        mValues.Clear()
        mValues.Expander = pValuesExist
        ' This runs after the base link set by MyBase.FromTable, so a derived characteristic's
        ' value node refers to the base's collection.
        If Not IsBaseCharacteristic Then mValues.ReferencedCollection = BaseCharacteristic.Values
        ValuesOrdered = QDgEnum.ToBoolean(isInfoObject.SIDMONFL)
        HierarchiesExist = QDgEnum.ToBoolean(isInfoObject.HIETABFL)
        HierarchiesVersionDependent = QDgEnum.ToBoolean(isInfoObject.HIEVERFL)
        HierarchiesTimeDependent = QDgEnum.ToBoolean(isInfoObject.HIETIMEDEP)
        HierarchiesStructureTimeDependent = QDgEnum.ToBoolean(isInfoObject.HIESTRTIMEDEP)
        LongTextExist = QDgEnum.ToBoolean(isInfoObject.TXTLGFL)
        MediumTextExist = QDgEnum.ToBoolean(isInfoObject.TXTMDFL)
        ShortTextExist = QDgEnum.ToBoolean(isInfoObject.TXTSHFL)
        CompoundState = QDgEnum.ToCompoundState(isInfoObject.CMPSTA)
        NavigationMode = QDgEnum.ToNavigationMode(isInfoObject.CHANAV)
        SelectionMode = QDgEnum.ToSelectionMode(isInfoObject.CHASEL)
        If isInfoObject.CHACONST <> "" Then
            ConstantValue = New QDbValue(Me, isInfoObject.CHACONST)
        Else
            ConstantValue = Nothing
        End If
        mValuePresentation.AbapValue = isInfoObject.CHAPRSNT
        mValuePresentationText.AbapValue = isInfoObject.CHAPRSNT
        GisType = isInfoObject.GISTP
        GisAttributeName = isInfoObject.GISATTRINM
        LowerCaseAllowed = QDgEnum.ToBoolean(isInfoObject.LOWERCASE)
        Dim aRSZ_X_IOBJ_CMP As RZX0.RSZ_X_IOBJ_CMP
        Dim aCharacteristic As QDbCharacteristic
        ' Compounds are read only for the CompoundedNormal state, taking the rows whose owner name
        ' equals this characteristic's. Each compound comes through Create, so it is the
        ' registered instance.
        If CompoundState = QDeCompoundState.CompoundedNormal Then
            For Each aRSZ_X_IOBJ_CMP In itCompound
                If Name.Value = aRSZ_X_IOBJ_CMP.IOBJNM Then
                    aCharacteristic = QDbCharacteristic.Create(aRSZ_X_IOBJ_CMP.IOBJCMP)
                    Compounds.Add(aCharacteristic, True)
                End If
            Next

        End If
        mF4QueryDesign.AbapValue = isInfoObject.F4DEFAULT
        mF4QueryExec.AbapValue = isInfoObject.F4QUERYEXEC
    End Sub

    ''' <summary>
    ''' Collapse is marked allowed first, and the base class then gets its say on the same result.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "Collapse"
                QDgGlobal.ToCommandAllowed(True, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        cPopupMenu = cPopupMenu Or QDePopupMenu.Clipboard
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <summary>
    ''' In instance-debug mode, texts get "-" plus the view pool key of this instance appended, so
    ''' copies can be told apart.
    ''' </summary>
    Private Function _Text(ByVal iText As String) As String
        If QDgConstants.InstanceDebug Then
            _Text = iText & "-" & QDbViewManager.ViewPoolKey(QDeAreaType.InfoProvider, _Instance)
        Else
            _Text = iText
        End If
    End Function

    ''' <summary>
    ''' Hidden characteristics tell the caller to dispose the header. In the compound-info area the
    ''' base header's icon is replaced by the information icon.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        If IsHidden Then
            ToDisplayHeader = QDeToDisplayResult.Dispose
        Else
            ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
            If iDisplayContext.AreaType = QDeAreaType.CompoundInfo Then
                cView.IconId = QDgConstants.IconId.MessageInformation
            End If
        End If
    End Function

    ''' <summary>
    ''' Dependencies are rebuilt from scratch on every call. In the compound-info area no child
    ''' nodes are added, so a characteristic shown as a compound stays flat.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ToDisplayDetail = QDeToDisplayResult.Display

        cView.Deps.Clear()
        If iDisplayContext.AreaType <> QDeAreaType.CompoundInfo Then
            Dim aView As IQDView
            If Compounds.Count > 0 Then
                ' The key extension joins the name and the calling area type, so the compound view
                ' built for one area is kept apart from the one built for another.
                Dim aDisplayContext As New QDbDisplayContext(QDeAreaType.CompoundInfo)
                aDisplayContext.ViewKeyExtension = Name.Value & iDisplayContext.AreaType
                aView = mCompounds.ToDisplay(aDisplayContext)
                ' The loop always takes item 0. It therefore ends only if adding a dependency to
                ' cView removes it from aView, so the dependencies move to cView before the
                ' temporary view is disposed.
                While aView.Deps.Count > 0
                    cView.Deps.Add(aView.Deps(0))
                End While
                aView.Dispose()
            End If

            ' Attributes are left out of both selection areas. The nodes are tagged ZZZ0, ZZZ1 and
            ' ZZZ2 in the order attributes, variables, values.
            If AttributesExist AndAlso iDisplayContext.AreaType <> QDeAreaType.SelectionInfoProvider AndAlso iDisplayContext.AreaType <> QDeAreaType.SelectionInfoProviderKeyfigure Then
                aView = mAttributes.ToDisplay(iDisplayContext)
                CType(aView, QDbViewNode).Tag = "ZZZ0"
                cView.Add(aView, -1)
            End If
            aView = mVariablesAll.ToDisplay(iDisplayContext)
            CType(aView, QDbViewNode).Tag = "ZZZ1"
            cView.Add(aView, -1)
            If ValuesExist Then
                aView = mValues.ToDisplay(iDisplayContext)
                CType(aView, QDbViewNode).Tag = "ZZZ2"
                cView.Add(aView, -1)
            End If
        End If
    End Function

    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Description = QDgGlobal.TextPool("172", "Characteristic")
                ' Task-bar details of a derived characteristic end with a "Based on:" line and the
                ' base's name and text.
                Case QDeDescriptionType.TaskBarDetails
                    Description = MyBase.Description(iDescriptionType)
                    If Not BaseCharacteristic Is Me Then
                        Description = Description & QDgGlobal.TextPool("075", "Based on:") & vbCrLf & BaseCharacteristic.Description(QDeDescriptionType.TaskBarNameAndText)
                    End If
                Case Else
                    Description = MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        ' Only the item's type matters; the area argument is ignored.
        IsMultiSelectAllowed = QDgGlobal.TypeChecks.IsType(iIQDDisplayable, GetType(QDbCharacteristic), True)
    End Function

    ''' <summary>
    ''' Prints the raw own flags for variables and attributes but the resolved ValuesExist. Reading
    ''' Variables.Loaded rebuilds the merged list on a derived characteristic. Compounds are written
    ''' one level deeper, each through its own DebugProtocol.
    ''' </summary>
    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        cProtocol.IsHierarchy = True
        cProtocol.WriteLine("CHA: " & Name.Value & "  [" & Text.ValueResolved & "]")
        cProtocol.Indent()
        With cProtocol
            .IsDetail = True
            cProtocol.WriteLine("VariablesExist = " & pVariablesExist.ToString)
            cProtocol.WriteLine("VariablesLoaded = " & Variables.Loaded.ToString)
            cProtocol.WriteLine("AttributesExist = " & mAttributesExist.ToString)
            cProtocol.WriteLine("AttributesLoaded = " & mAttributes.Loaded.ToString)
            cProtocol.WriteLine("ValuesExist = " & ValuesExist.ToString)
            cProtocol.WriteLine("ValuesLoaded = " & Values.Loaded.ToString)
            cProtocol.WriteLine("ValuesOrdered = " & ValuesOrdered.ToString)
            cProtocol.WriteLine("HierarchiesExist = " & HierarchiesExist.ToString)
            cProtocol.WriteLine("HierarchiesVersionDependent = " & HierarchiesVersionDependent.ToString)
            cProtocol.WriteLine("HierarchiesTimeDependent = " & HierarchiesTimeDependent.ToString)
            cProtocol.WriteLine("LongTextExist = " & LongTextExist.ToString)
            cProtocol.WriteLine("MidTextExist = " & MediumTextExist.ToString)
            cProtocol.WriteLine("ShortTextExist = " & ShortTextExist.ToString)
            cProtocol.WriteLine("CompoundState = " & CompoundState.ToString)
            cProtocol.WriteLine("NavigationMode = " & NavigationMode.ToString)
            cProtocol.WriteLine("SelectionMode = " & SelectionMode.ToString)
            cProtocol.WriteLine("Presentation = " & ValuePresentation.ToString)
            cProtocol.WriteLine("LowerCaseAllowed = " & LowerCaseAllowed.ToString)
            .IsDetail = False
        End With
        cProtocol.Unindent()
        cProtocol.Indent()
        If CompoundState = QDeCompoundState.CompoundedNormal Then
            cProtocol.WriteLine("Compounds")
            For Each aCharacteristic As QDbCharacteristic In mCompounds
                cProtocol.Indent()
                aCharacteristic.DebugProtocol(cProtocol)
                cProtocol.Unindent()
            Next
        End If
        cProtocol.Unindent()
    End Sub

    ''' <summary>
    ''' Handles both the own variables and, once subscribed by the pBaseInfoObject setter, the
    ''' base's variables. The merged list is rebuilt before the event is passed on.
    ''' </summary>
    Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Handles pVariables.RedisplayNecessary
        VariablesUpdate(False)
        OnRedisplayNecessary(iEventArgs)
    End Sub

    Public Property ValuePresentation() As QDpValuePresentation Implements IQDPropertiesCharacteristic.ValuePresentation
        Get
            Return mValuePresentation
        End Get
        Set(ByVal value As QDpValuePresentation)
            mValuePresentation = value
        End Set
    End Property
    ''' <summary>
    ''' While the text presentation is still at its default, it is set from the longest text that
    ''' exists. With no long text but a medium text it becomes "1", and with none of the three it
    ''' stays at the default.
    ''' </summary>
    Public ReadOnly Property ValuePresentationText() As QDpValuePresentationText
        Get
            If mValuePresentationText.IsDefault Then
                If LongTextExist Then
                    mValuePresentationText.Value = "2"
                ElseIf MediumTextExist Then
                    mValuePresentationText.Value = "1"
                ElseIf ShortTextExist Then
                    mValuePresentationText.Value = "0"
                End If
            End If
            Return mValuePresentationText
        End Get
    End Property
End Class

' Represents an attribute of a characteristic, tied to attribute metadata and to the
' characteristic under which it is displayed. Instances come from the shared Create functions.
' These reuse the Uid of an existing attribute with the same metadata and display characteristic,
' and otherwise hand out a new virtual Uid. FromTable reads a stored attribute row and links the
' attribute to the element named in it through WhereUsed. ToTable writes that row back and sets
' the cross-reference flags. Paste checks and pastes are delegated to the parent flat area or the
' parent drilldown, and redisplay events of the metadata are forwarded.
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.common.appl

''' ****************************************************************************************************
''' Friend Class QDbAttribute
''' ****************************************************************************************************
Friend Class QDbAttribute
    Inherits QDbElement
    Implements IQDPropertyProvider
    '
    Private WithEvents mAttributeMeta As QDbAttributeMeta
    ''' <summary>
    ''' Value presentation and its text counterpart are created in each constructor, and the text
    ''' object wraps the same presentation object. FromTable loads both from one stored field;
    ''' ToTable writes them back as one value.
    ''' </summary>
    Private mValuePresentation As QDpValuePresentation
    Private mValuePresentationText As QDpValuePresentationText
    ''' <summary>
    ''' Cached characteristic. It is set by Create and FromTable and replaced by
    ''' DisplayCharacteristic whenever a drilldown is found in WhereUsed.
    ''' </summary>
    Private mDisplayCharacteristic As QDbCharacteristic
    ''' <summary>
    ''' Shadows the base field of the same name, so base-class code does not see this value;
    ''' FromTable and ToTable here read and write it.
    ''' </summary>
    Private Shadows mHidden As QDeHidden
    '
    Friend Shared Empty As New QDbAttribute()
    '
    ''' ****************************************************************************************************
    ''' Public Overrides Method EmptyInstance
    ''' ****************************************************************************************************
    Public Overrides Function EmptyInstance() As QDbElement
        ' The same shared instance is returned on every call.
        Return Empty
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Private Method Init
    ''' ****************************************************************************************************
    Private Sub Init()
        pElementType = QDeElementType.Attribute
        pElementSubType = QDeElementType.Attribute
        pRequiredTables = IRZX0.QueryTableName.ImportantViews          'Import nach settings Tablerequest verschoben                    
        ' The overriding AreaType setter ignores values and its getter always returns Attribute,
        ' so the area type does not depend on this assignment.
        AreaType = QDeAreaType.Attribute

    End Sub
    'SUB New
    ''' ****************************************************************************************************
    ''' Public Constructor New
    ''' ****************************************************************************************************
    Public Sub New()
        ' The text presentation is given the value presentation it belongs to, so the two must be
        ' created in this order.
        mValuePresentation = New QDpValuePresentation(Me)
        mValuePresentationText = New QDpValuePresentationText(Me, mValuePresentation)
        'Termination erfolgt bei Beendigung des Topics
        Init()
    End Sub
    'SUB New
    ''' ****************************************************************************************************
    ''' Public Constructor New
    ''' ****************************************************************************************************
    Public Sub New(ByVal iUid As String)
        ' Same set-up as the parameterless constructor, with the Uid passed to the base.
        MyBase.new(iUid)
        mValuePresentation = New QDpValuePresentation(Me)
        mValuePresentationText = New QDpValuePresentationText(Me, mValuePresentation)
        Init()
    End Sub
    'SUB New

    ''' ****************************************************************************************************
    ''' Friend Shared Function Create
    ''' ****************************************************************************************************
    Friend Shared Function Create(ByVal iAttributeMeta As QDbAttributeMeta, _
                                  ByVal iDisplayCharacteristic As QDbCharacteristic) As QDbAttribute
        '
        Dim rUid As String = ""
        '
        'VIRTUAL GUID als Hinweis, dass Attribut noch eine neue UID bekommt !!!

        For Each rElement As QDbElement In QDgGlobal.Elements '28.02.2008, es gibt bereits ein Attribut mit diesem Namen, die Uid wird von einem anderen Attribute (mit gleichem Namen) an den üpbergegebenen Elementakt weitergegeben
            ' The scan takes the Uid of the first attribute whose metadata and display
            ' characteristic are the same objects as the arguments. Reading DisplayCharacteristic
            ' here can also refresh that attribute's cached characteristic from its drilldown.
            If TypeOf (rElement) Is QDbAttribute Then
                Dim rAttribute As QDbAttribute = DirectCast(rElement, QDbAttribute)
                If rAttribute.AttributeMeta Is iAttributeMeta AndAlso _
                   iDisplayCharacteristic Is rAttribute.DisplayCharacteristic Then
                    rUid = rAttribute.Uid
                    Exit For
                End If
            End If
        Next

        If rUid = "" Then
            ' No matching attribute was found, so a new virtual Uid is used.
            rUid = QDgGlobal.NewVirtualUid
        End If

        '3) Attribut anlegen und Schlüssel setzen

        Dim rAttr As QDbAttribute = QDbAttribute.Create(rUid, False)
        ' Create(rUid, False) returns whatever QDgGlobal.Elements holds for a reused Uid; metadata
        ' and characteristic are then assigned to it again, and its type fields stay as they are
        ' because Init is skipped.
        rAttr.mAttributeMeta = iAttributeMeta
        rAttr.mDisplayCharacteristic = iDisplayCharacteristic

        Return rAttr

    End Function

    ''' ****************************************************************************************************
    ''' Friend Shared Function Create
    ''' ****************************************************************************************************
    Friend Shared Function Create(ByVal iUid As String, ByVal iWithInit As Boolean) As QDbAttribute
        ' Looks the Uid up in the global element collection. An element of another type under that
        ' Uid raises QDxElementException carrying the Uid, so a Uid never yields an attribute over
        ' a different element type.
        Dim rRecord As QDbElement = QDgGlobal.Elements(iUid)
        '
        If rRecord Is Nothing Then
            ' Not found: a new attribute is constructed with the given Uid.
            rRecord = New QDbAttribute(iUid)
        ElseIf Not TypeOf (rRecord) Is QDbAttribute Then
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", rRecord.Text.Value, rRecord.Uid, rRecord.GetType.Name, "QDbAttribute")) With {.Uid = rRecord.Uid}
        End If
        '
        If iWithInit Then
            ' Init resets element type, subtype and required tables. With iWithInit False, an
            ' existing element keeps its current values.
            DirectCast(rRecord, QDbAttribute).Init()
        End If
        '
        Return DirectCast(rRecord, QDbAttribute)
        '
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Public Overrides ReadOnly Property IsInitial
    ''' ****************************************************************************************************
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' Attributes never report themselves as initial.
            Return False
        End Get
    End Property
    'PRO
    ''' ****************************************************************************************************
    ''' Public Overrides ReadOnly Property Name
    ''' ****************************************************************************************************
    Public Overrides ReadOnly Property Name() As QDpName
        Get
            ' Each read copies the metadata name into the base name, so a change in the metadata
            ' shows up here. Before metadata is set, the base name is returned unchanged.
            If mAttributeMeta IsNot Nothing Then
                MyBase.Name.Value = mAttributeMeta.Name
            End If
            Return MyBase.Name
        End Get
    End Property
    'PRO
    ''' ****************************************************************************************************
    ''' Public ReadOnly Property Characteristic
    ''' ****************************************************************************************************
    Public ReadOnly Property Characteristic() As QDbCharacteristic
        Get
            ' Requires mAttributeMeta; reading this before Create or FromTable has assigned
            ' metadata fails with a null reference.
            Return mAttributeMeta.Characteristic
        End Get
    End Property
    ''' ****************************************************************************************************
    ''' Public ReadOnly Property Attribute
    ''' ****************************************************************************************************
    Public ReadOnly Property AttributeMeta() As QDbAttributeMeta
        Get
            Return mAttributeMeta
        End Get
    End Property
    ''' ****************************************************************************************************
    ''' Public ReadOnly Property ValuePresentation
    ''' ****************************************************************************************************
    Public ReadOnly Property ValuePresentation() As QDpValuePresentation
        Get
            Return mValuePresentation
        End Get
    End Property
    ''' ****************************************************************************************************
    ''' Public ReadOnly Property ValuePresentationText
    ''' ****************************************************************************************************
    Public ReadOnly Property ValuePresentationText() As QDpValuePresentationText
        Get
            Return mValuePresentationText
        End Get
    End Property
    ''' ****************************************************************************************************
    ''' Public Overrides Property AreaType
    ''' ****************************************************************************************************
    Public Overrides Property AreaType() As QDeAreaType
        Get
            ' Fixed value; assignments through the setter are dropped.
            Return QDeAreaType.Attribute
        End Get
        'NOTE         : AreaType wird bei CoPunkten verwendet, die auch 
        '               außerhalb von Areas vorkommen. Bei sonstigen 
        'Elementen wird vom Parent
        Set(ByVal value As QDeAreaType)
            'Ignore Set
        End Set
    End Property
    'PRO
    ''' ****************************************************************************************************
    ''' Public ReadOnly Property DisplayCharacteristic
    ''' ****************************************************************************************************
    Public ReadOnly Property DisplayCharacteristic() As QDbCharacteristic
        Get
            Dim rUsing As QDbElement = Nothing
            Dim rDrilldown As QDbDrilldown = Nothing
            '
            For Each rUsing In WhereUsed
                If TypeOf (rUsing) Is QDbDrilldown Then
                    rDrilldown = DirectCast(rUsing, QDbDrilldown)
                    '
                    mDisplayCharacteristic = rDrilldown.Characteristic
                    Exit For
                End If
            Next rUsing
            '
            Return mDisplayCharacteristic
            '
        End Get
    End Property
    'PRO
    Protected Overloads Overrides Sub FromTable(ByVal isEltAttr As RSZ_X_ELTATTR, _
                                                ByVal iElements As QDcElement)
        'Verarbeitung von RSZ_X_ELTATTR
        '
        MyBase.FromTable(isEltAttr, iElements)
        '
        mAttributeMeta = QDbAttributeMeta.Create(isEltAttr.IOBJNM, isEltAttr.ATTRINM, "")
        ' Metadata and display characteristic both come from the row's characteristic name; the
        ' metadata is keyed by characteristic and attribute name.
        mDisplayCharacteristic = QDbCharacteristic.Create(isEltAttr.IOBJNM)
        '
        'NOTE :         : Attribute haben nur Values
        mValuePresentation.AbapValue = isEltAttr.IOBJPRSNT
        ' Both presentation objects take the same stored presentation field.
        mValuePresentationText.AbapValue = isEltAttr.IOBJPRSNT
        '
        mHidden = QDgEnum.ToHidden(isEltAttr.HIDDEN)
        '
        'WhereUsed => Drilldown
        'Using = Filter etc.
        Dim rUsing As QDbElement = Nothing
        ' The element named by ELTUID is looked up among the given elements. If found, it becomes
        ' a WhereUsed entry, which later drives DisplayCharacteristic and ToTable; otherwise the
        ' attribute keeps no link.
        ElementLookup(isEltAttr.ELTUID, rUsing, iElements)
        If rUsing IsNot Nothing Then
            WhereUsedAdd(rUsing)
        End If
        '        
    End Sub
    ''' <summary>
    ''' Property rows need nothing beyond the base handling.
    ''' </summary>
    Protected Overloads Overrides Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                                ByVal iElements As QDcElement)
        'Verarbeitung von RSZ_X_ELTPROP
        '
        MyBase.FromTable(isEltProp, iElements)
    End Sub

    ''' <summary>
    ''' Writes a row only when the copy includes attributes and a QDbSelection is found in
    ''' WhereUsed; the return value tells whether a row was added.
    ''' </summary>
    Protected Overloads Overrides Function ToTable(ByVal itEltAttr As RSZ_X_ELTATTRTable, _
                                                   ByVal iToTableInfo As QDbCopyInfo) As Boolean
        'Verarbeitung von RSZ_X_ELTATTR
        '
        Dim rSelectionFound As Boolean = False
        Dim rRecord As RSZ_X_ELTATTR
        Dim rUsingSelection As QDbSelection = Nothing
        '
        If iToTableInfo.CopyWithAttributes Then
            rRecord = New RSZ_X_ELTATTR
            ' The Uid written is the one UidGet chooses for this copy.
            rRecord.ATTRUID = UidGet(iToTableInfo)
            rRecord.ATTRINM = mAttributeMeta.Name
            rRecord.IOBJPRSNT = mValuePresentation.ToAbap(mValuePresentationText)
            rRecord.HIDDEN = QDgEnum.ToAbap(mHidden)
            '
            'Not needed, because attribute is only member of WhereUsed one QDbDrilldown
            'The Attribute in a filter is searchd in the attributes of the Characteristic,
            'not in the EltXRef
            '        
            For Each rElement As QDbElement In WhereUsed
                ' The first selection in WhereUsed owns the row.
                If TypeOf (rElement) Is QDbSelection Then
                    rUsingSelection = DirectCast(rElement, QDbSelection)
                    rSelectionFound = True
                    Exit For
                End If
            Next rElement
            'Ein Attribut gehört zu einem Qd-Element oder zu einer Variable als Selection.
            'Erkennbar ist das, an der Drilldown'UID, die mittels Eltxref die Selection ID hat 
            If rSelectionFound Then
                rRecord.ELTUID = rUsingSelection.UidGet(iToTableInfo)
                ' POSIT is the 1-based place of this attribute in the owner's Using list,
                ' converted with a length argument of 4; for example, index 0 is written as 1.
                rRecord.POSIT = QDgEnum.ToAbap(rUsingSelection.UsingIndexOf(Me) + 1, 4)
                If TypeOf (rUsingSelection) Is QDbDrilldown Then
                    ' The characteristic name is written only when the owner is a drilldown; for
                    ' other selections IOBJNM is left unset.
                    rRecord.IOBJNM = DirectCast(rUsingSelection, QDbDrilldown).Characteristic.Name.Value
                End If
                ' Without an owning selection the record is discarded and False is returned.
                itEltAttr.Add(rRecord)
            End If
        End If
        '
        Return rSelectionFound
        '
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Friend Overrides Function ToTable (of EltXRef)
    ''' ****************************************************************************************************
    Protected Friend Overloads Overrides Function ToTable(ByVal iSource As QDbElement, _
                                                ByVal isEltXRef As RSZ_X_ELTXREF, _
                                                ByVal iToTableInfo As QDbCopyInfo) As Boolean
        'Ein Attribut ändert nur seine Layoutinformation auf iAreaType
        'Die Einstellung OPTIONAL hängt beim Attribut nicht vom Layouttype sondern 
        'vom Layouttype des Parents ab. 
        '
        MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
        '
        If TypeOf iSource Is QDbDrilldown Then
            ' These values override what the base ToTable wrote. Under a drilldown the row is
            ' marked not optional and gets no layout type; under any other source it is optional
            ' and gets the Attribute layout type.
            isEltXRef.OPTIONAL = QDgEnum.ToAbap(False)      'Wenns in einer Flat_Area lie
            isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Nil)          'Gilt fürs Attribut nie
            '
        Else
            isEltXRef.OPTIONAL = QDgEnum.ToAbap(True)        'In Filter_Area immer optional    
            isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Attribute)    'Nur wenn Attribut aktiv gewählt wird bekommt eltaxref die AreaType
            '
        End If
        '
        Return True
        '
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Protected Overrides Sub DeleteIgnoreListGet
    ''' ****************************************************************************************************
    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
                                                ByVal cIgnoreList As QDcElement)

        ' Every element in WhereUsed is added to the ignore list passed in; the cast requires
        ' WhereUsed to be a QDcElement.
        cIgnoreList.AddRange(DirectCast(WhereUsed, QDcElement), True)

    End Sub
    'SUB
    ''' ****************************************************************************************************
    ''' Public Overrides Method IconId
    ''' ****************************************************************************************************
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Checked in order: switched icon first, then extension icon, then the plain attribute
            ' icon.
            If WithSwitch(False) Then
                Return QDgConstants.IconId.AttributeSwitched
                '
            ElseIf pIsExtended Then
                Return QDgConstants.IconId.AttributeExtension
                '
            Else
                Return QDgConstants.IconId.Attribute
                '
            End If
        End Get
    End Property
    'PRO
    ''' ****************************************************************************************************
    ''' Public Overrides Method ViewPoolId
    ''' ****************************************************************************************************
    Default Public Overrides ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
        Get
            Dim rViewPoolId As String = MyBase.ViewPoolId(iDisplayContext)
            '
            If iDisplayContext.ParentCharacteristic IsNot Nothing Then
                ' With a parent characteristic in the display context, its id and an underscore
                ' are prefixed, e.g. ids P and A give P_A, so one attribute under different
                ' characteristics gets distinct ids.
                rViewPoolId = iDisplayContext.ParentCharacteristic.ViewPoolId(iDisplayContext) & "_" & rViewPoolId
            End If
            '
            Return rViewPoolId
            '
        End Get
    End Property
    'PRO
    ''' ****************************************************************************************************
    ''' Public Overrides ReadOnly Property Description
    ''' ****************************************************************************************************
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                ' The object name is the pooled text under key 177, with "Attribute" as fallback;
                ' other description types use the base.
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("177", "Attribute")

                Case Else
                    Return MyBase.Description(iDescriptionType)

            End Select
        End Get
    End Property
    ''' ****************************************************************************************************
    ''' Friend Method CommandAllowed
    ''' ****************************************************************************************************
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                        ByVal iCommandContext As QDbCommandContext, _
                                        ByRef cResult As QDeCommandAllowed)
        ' Remove, Cut and Paste pass True to ToCommandAllowed and Copy passes False; other
        ' commands are not changed here. The base method then runs for every command.
        Select Case iCommand.Name
            Case "RemoveModelObject"
                ToCommandAllowed(True, cResult)
            Case "Cut"
                ToCommandAllowed(True, cResult)
            Case "Copy"
                ToCommandAllowed(False, cResult)
            Case "Paste"
                ToCommandAllowed(True, cResult)
        End Select
        '
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
        '
    End Sub
    ''' ****************************************************************************************************
    ''' Friend Method PasteAllowed
    ''' ****************************************************************************************************
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Dim rTargetElement As QDbElement
        Dim rTargetDrilldown As QDbDrilldown = Nothing
        Dim rTargetRelativePositions As QDeRelativePositions = QDeRelativePositions.Nil

        ' No positions are offered when nothing is dragged or when the dragged sources include
        ' this attribute itself.
        If cPasteInfo.SourceAvailable AndAlso Not cPasteInfo.SourceContains(Me) Then
            '
            If cPasteInfo.TargetAreaIsFlat Then
                ' In a flat target the parent flat area makes the check. IsForwarded is set first,
                ' so that area returns Above and Below unless the source matches one of its own
                ' elements.
                Dim rFlatArea As QDbArea = ParentArea(QDeAreaType.Flat)
                'Paste with Info Provider directly sitting on Flat Star
                cPasteInfo.IsForwarded = True
                rTargetRelativePositions = rFlatArea.PasteAllowed(cPasteInfo)
                '
            ElseIf cPasteInfo.TargetAreaIsSheet AndAlso cPasteInfo.SourceIsAttribute Then
                ' On a sheet target only attribute sources reach here, and the check goes to the
                ' parent selection if it is a drilldown; any other parent leaves Nil.
                rTargetElement = Parent(QDeElementType.Selection)
                If TypeOf (rTargetElement) Is QDbDrilldown Then
                    rTargetDrilldown = DirectCast(rTargetElement, QDbDrilldown)
                End If
                If rTargetDrilldown IsNot Nothing Then
                    'SheetAreaType = QDeAreaType.Row orQDeAreaType.Column
                    rTargetRelativePositions = rTargetDrilldown.PasteAllowed(cPasteInfo)
                    'Ich kann nur vor dem Attribute als alleinsitzendem aber auch zus. mit vorh. Attributen einen Drilldown einpasten
                    'Ich kann auch nachdem vorhandenen Attribute einen Drilldown einpasten, also wenn
                    If rTargetRelativePositions = QDeRelativePositions.Below Then
                        ' Below from the drilldown is widened to Above and Below, so a source can
                        ' also go before this attribute.
                        rTargetRelativePositions = QDeRelativePositions.AboveAndBelow
                    End If
                    '
                End If
            End If
            '
        End If
        '
        Return rTargetRelativePositions
        '
    End Function
    ''' ****************************************************************************************************
    ''' Friend Method Paste
    ''' ****************************************************************************************************
    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
                                    ByVal iRelativePosition As QDeRelativePositions, _
                                    ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim rElement As QDbElement
        Dim rTargetDrilldown As QDbDrilldown = Nothing
        Dim rSuccessful As Boolean
        '
        If iPasteInfo.SourceAvailable Then
            If iPasteInfo.TargetAreaIsFlat Then
                ' Flat target: the parent flat area pastes, with this attribute as the anchor.
                ParentArea(QDeAreaType.Flat).DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
                '
            Else
                'TargetAreaTpye ist Row oder Column
                rElement = Parent(QDeElementType.Selection)
                If TypeOf (rElement) Is QDbDrilldown Then
                    rTargetDrilldown = DirectCast(rElement, QDbDrilldown)
                End If
                If rTargetDrilldown IsNot Nothing Then
                    ' Insert index in the drilldown's Using list: this attribute's own index when
                    ' the Above flag is set, otherwise the next one; for example, at index 2,
                    ' pasting below gives 3.
                    Dim rPosition As Integer = rTargetDrilldown.UsingIndexOf(Me)
                    If (iRelativePosition And QDeRelativePositions.Above) <> QDeRelativePositions.Above Then
                        rPosition = rPosition + 1
                    End If
                    ' The drilldown performs the paste, and its result is returned.
                    rSuccessful = rTargetDrilldown.Paste(rPosition, iPasteInfo, eUndoBuffer)
                End If
                '
            End If
        End If
        '
        Return rSuccessful
        '
    End Function
    'FUN
#Region "Implementation of IQDPropertyProvider"
    ''' <summary>
    ''' Properties of the attribute resolve their parent to its metadata object.
    ''' </summary>
    Public Overridable Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object Implements IQDPropertyProvider.PropertyParent
        Return mAttributeMeta
    End Function
#End Region
    Private Sub mAttributeMeta_RedisplayNecessary(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Handles mAttributeMeta.RedisplayNecessary
        ' Redisplay requests from the metadata are raised again as this element's own redisplay
        ' event.
        OnRedisplayNecessary(iEventArgs)
    End Sub
End Class

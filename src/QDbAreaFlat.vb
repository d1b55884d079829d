' Models the tabular (flat) layout area of a sheet. It writes its elements out as cross-reference
' rows, decides where characteristics, key figures and attributes may be dropped, and turns
' dropped sources into elements. The parent sheet passed to the constructor is kept so that
' pasting a key figure can first create the sheet's key-figure structure. PasteAllowed does the
' check and Paste does the work: Paste collects new or existing elements from the source views and
' hands them to PasteEntries after recording undo state. QDbAttribute forwards its PasteAllowed
' and Paste calls here when the target area is flat, setting IsForwarded first.
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.common.appl

''' ****************************************************************************************************
''' Class QDbAreaFlat
''' ****************************************************************************************************
Friend Class QDbAreaFlat
    Inherits QDbArea

    ''' <summary>
    ''' Parent sheet stored once by Init. Paste uses it to look for and create the key-figure
    ''' structure, so it must not be Nothing when a key figure is pasted from an InfoProvider.
    ''' </summary>
    Private mParentSheet As QDbSheet

    ''' ****************************************************************************************************
    ''' Private Method Init
    ''' ****************************************************************************************************
    Private Sub Init(ByVal iParentSheet As QDbSheet)
        ' All initial settings, including the parent sheet, are made between BeginInit and EndInit
        ' of the base class; further initial settings belong between the two calls.
        BeginInit()
        '
        AreaType = QDeAreaType.Flat
        pIconId = QDgConstants.IconId.FlatMode
        '
        Text.Value = QDgGlobal.TextPool("018", "Tabular mode")
        mParentSheet = iParentSheet
        '
        EndInit()
    End Sub
    ''' ****************************************************************************************************
    ''' Public Constructor New
    ''' ****************************************************************************************************
    Public Sub New(ByVal iParentSheet As QDbSheet)
        ' The base class is constructed before Init runs, so the base state exists when area type,
        ' icon and caption are assigned.
        MyBase.new()
        Init(iParentSheet)
    End Sub
    ''' ****************************************************************************************************
    ''' Public Constructor New
    ''' ****************************************************************************************************
    Public Sub New(ByVal iUid As String, ByVal iParentSheet As QDbSheet)
        ' Passes the Uid to the base constructor; the rest of the set-up is the same Init call.
        MyBase.new(iUid)
        Init(iParentSheet)
    End Sub

    ''' ****************************************************************************************************
    ''' Friend Method ToTable
    ''' ****************************************************************************************************
    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal iTarget As QDbElement, _
                                      ByRef cPosition As Integer, _
                                      ByVal itEltXRef As RSZ_X_ELTXREFTable, _
                                      ByVal iToTableInfo As QDbCopyInfo) As Boolean
        '
        Dim rEltXRef As RSZ_X_ELTXREF = Nothing
        '
        'Keine XREF-Einträge für Elemente aus DBRange
        '
        If iTarget.IsPrivate Then
            ' A private target gets no cross-reference row and no flat position. It writes its own
            ' rows into the whole table with position 0, and cPosition is left unchanged.
            iTarget.ToTable(iSource, 0, itEltXRef, iToTableInfo)
        Else
            ' A public target gets its own cross-reference row. cPosition is ByRef, so numbering
            ' continues across calls: starting from 0, three public elements get 1, 2 and 3, and
            ' private elements between them are skipped.
            rEltXRef = CreateXREFLine(itEltXRef, iSource, iTarget, iToTableInfo)
            cPosition = cPosition + 1
            ' The running position is converted with QDgEnum.ToAbap using a length argument of 10.
            rEltXRef.FLAT_POSN = QDgEnum.ToAbap(cPosition, 10)
            'NOTE : 10.10.2007 :  Die Rangefilterung darf nur auf das 
            '       Drilldown-Element angewandt werden, alle anderen 
            '       Elemente nehmen unkonditioniert am Result teil
            '
            iTarget.ToTable(iSource, rEltXRef, iToTableInfo)
        End If
        '
        Return True
        '
    End Function
    'SUB
    ''' ****************************************************************************************************
    ''' Public Overrides Method PasteAllowed
    ''' ****************************************************************************************************
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        '
        Dim rRelativePositions As QDeRelativePositions = QDeRelativePositions.Nil
        ' View handed to DoDefaultPasteAllowed. It starts as this area's own view for the flat
        ' area type and is replaced by the view of a matching drilldown or attribute below.
        Dim rMyView As IQDView = Nothing
        ' Positions offered around an item by default. Switched to OnItem when the source already
        ' has an element in this area.
        Dim rRelativePositionsOfItem As QDeRelativePositions = QDeRelativePositions.AboveAndBelow
        ' Stays False when no case matches, and the method then returns Nil, e.g. for a source
        ' from another area type that is not a key figure, characteristic or attribute.
        Dim rAllowed As Boolean
        '
        If cPasteInfo.SourceAvailable Then
            rMyView = FindMyView(AreaType)
            '
            '--------------------------------------------------------
            'Note: Eine Param-Area kann nur innerhalb der eigenen 
            '      AreaFlat und auch nur oberhalb/unterhalb eines
            '      entspr. Itemelement gepastet werden.
            '740+- Verwendung von Aliasen 
            '
            Select Case True
                ' Select Case True takes the first case whose condition holds, so a source from
                ' this same area type is allowed before its kind is checked.
                Case AreaType = cPasteInfo.SourceAreaType
                    rAllowed = True
                    '                
                Case cPasteInfo.SourceIsKeyfigure
                    rAllowed = True
                    '
                Case cPasteInfo.SourceIsCharacteristic
                    rAllowed = True 'Kann jetzt oberhalb oder unterhalb vorh. Merkmalsauswahl einpastet werden
                    ' Compares by reference against every drilldown in Using. If the pasted
                    ' characteristic already has a drilldown here, the paste targets that
                    ' drilldown itself (OnItem). IsForwarded is cleared so the default check runs
                    ' even for a call forwarded from an attribute.
                    For Each rElement As QDbElement In Me.Using 'Paste, wlec hdie durch ein Filter weggefilterte Drilldowne berücksichtigt
                        If TypeOf rElement Is QDbDrilldown Then
                            With DirectCast(rElement, QDbDrilldown)
                                If .Characteristic Is cPasteInfo.Source Then
                                    cPasteInfo.IsForwarded = False
                                    rRelativePositionsOfItem = QDeRelativePositions.OnItem
                                    rMyView = .FindMyView(AreaType)
                                    Exit For
                                End If
                            End With
                        End If
                    Next
                Case cPasteInfo.SourceIsAttribute
                    rAllowed = True
                    ' The same search for an attribute whose metadata is the pasted source; the
                    ' first match wins.
                    For Each rElement As QDbElement In Me.Using
                        If TypeOf rElement Is QDbAttribute Then
                            With DirectCast(rElement, QDbAttribute)
                                If .AttributeMeta Is cPasteInfo.Source Then
                                    cPasteInfo.IsForwarded = False
                                    rRelativePositionsOfItem = QDeRelativePositions.OnItem
                                    rMyView = .FindMyView(AreaType)
                                    Exit For
                                End If
                            End With
                        End If
                    Next
            End Select

            If rAllowed Then
                ' A forwarded call that found no matching element gets Above and Below without
                ' further checks. QDbAttribute.PasteAllowed sets IsForwarded before it delegates
                ' here.
                If cPasteInfo.IsForwarded Then
                    rRelativePositions = QDeRelativePositions.AboveAndBelow
                Else
                    ' Otherwise the base class decides, using the chosen view, the item positions
                    ' and the target view.
                    rRelativePositions = MyBase.DoDefaultPasteAllowed(rMyView, cPasteInfo, rRelativePositionsOfItem, cPasteInfo.NewTargetView)
                End If
            End If
        End If
        '
        Return rRelativePositions
        '
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Public Overrides Method Paste
    ''' ****************************************************************************************************
    Public Overrides Function Paste(ByVal iPosition As Integer, _
                                    ByVal iRelativePosition As QDeRelativePositions, _
                                    ByVal iPasteInfo As QDbPasteInfo, _
                                    ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        '
        Dim rElements As New QDcElement(QDgGlobal.DisplayClassAndMethod)
        ' Stays False when no element is collected; then nothing is written to the undo buffer and
        ' False is returned.
        Dim rSuccessful As Boolean
        ' Set only when a source is an existing sheet element; passed on to PasteEntries.
        Dim rRelativePositionsOfItemWhenForwarded As Boolean
        Dim rTargetAreaType As QDeAreaType = iPasteInfo.TargetAreaType
        '
        If iPasteInfo.SourceAvailable Then
            '
            With New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)
                ' The characteristic collection of the enclosing With block records the
                ' characteristics handled in this paste. Dropping the same characteristic twice,
                ' or a characteristic together with one of its attributes, therefore yields one
                ' drilldown.
                For Each rSourceView As IQDView In iPasteInfo.SourceViews
                    ' Model object behind the dragged view; the source flags checked below fix its
                    ' concrete type.
                    Dim rDisplayable As IQDDisplayable = rSourceView.ModelObject
                    Select Case True
                        '
                        '-- Area = InfoProvider
                        '
                        Case iPasteInfo.SourceAreaIsInfoProvider
                            Select Case True
                                Case iPasteInfo.SourceIsKeyfigure
                                    ' A key figure needs the sheet's key-figure structure. If none
                                    ' exists, one is created on the column axis at position 0
                                    ' before the member selection is added.
                                    If mParentSheet.StructureKeyfigure Is Nothing Then
                                        mParentSheet.StructureCreate(QDeAreaType.Column, 0)
                                    End If
                                    rElements.Add(New QDbStructureMemberSelection(rSourceView), False)
                                    '
                                Case iPasteInfo.SourceIsCharacteristic
                                    ' Drilldowns are created for the row axis. A drilldown is
                                    ' skipped when the area's Using list already holds it or this
                                    ' paste has already collected it.
                                    Dim rCharacteristic As QDbCharacteristic = DirectCast(rDisplayable, QDbCharacteristic)
                                    If Not .Contains(rCharacteristic) Then
                                        .Add(rCharacteristic, True)
                                        '
                                        Dim rDrilldown As QDbDrilldown = CreateDrilldown(rCharacteristic, QDeAreaType.Row)
                                        '
                                        If Not UsingContains(rDrilldown) AndAlso Not rElements.Contains(rDrilldown) Then
                                            rElements.Add(rDrilldown, False)
                                            'Suppress sofern bereits in FlatArea vorhanden
                                        End If
                                    End If
                                    '
                                Case iPasteInfo.SourceIsAttribute
                                    ' For an attribute, the characteristic comes from the value
                                    ' type's display characteristic for this view. It gets a
                                    ' drilldown in the same way, so the drilldown enters the list
                                    ' before the attribute.
                                    Dim rCharacteristic As QDbCharacteristic = DirectCast(rDisplayable, IQDValueType).DisplayCharacteristic(rSourceView)

                                    If Not .Contains(rCharacteristic) Then
                                        .Add(rCharacteristic, True)
                                        Dim rDrilldown As QDbDrilldown = CreateDrilldown(rCharacteristic, QDeAreaType.Row)
                                        '
                                        If Not UsingContains(rDrilldown) AndAlso Not rElements.Contains(rDrilldown) Then
                                            rElements.Add(rDrilldown, False)
                                            'Suppress sofern bereits in FlatArea vorhanden
                                        End If
                                    End If
                                    ' QDbAttribute.Create reuses the Uid of an existing attribute
                                    ' with the same metadata and display characteristic.
                                    Dim rAttribute As QDbAttribute = QDbAttribute.Create(DirectCast(rDisplayable, QDbAttributeMeta), rCharacteristic)

                                    If Not rElements.Contains(rAttribute) Then
                                        rElements.Add(rAttribute, False)
                                        'Suppress sofern bereits in FlatArea vorhanden
                                    End If
                                    '
                            End Select
                            '
                            '-- Area = aus Sheet-Pool
                            '
                        Case iPasteInfo.SourceIsAllowedInFlat
                            ' Sources from the sheet's pool must carry a model object. Only
                            ' drilldowns, structure members and attributes are taken, and the
                            ' existing element object itself is added.
                            Log.Debug.Assert(rDisplayable IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Missing ModelObject!", "")
                            If iPasteInfo.SourceIsDrilldown OrElse iPasteInfo.SourceIsStructureMember OrElse iPasteInfo.SourceIsAttribute Then
                                rElements.Add(DirectCast(rDisplayable, QDbElement), False)
                                rRelativePositionsOfItemWhenForwarded = True
                            End If
                    End Select
                Next rSourceView
            End With
        End If
        '
        If rElements.Count > 0 Then
            ' Undo state for the target context is recorded before PasteEntries changes the area.
            ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
            rSuccessful = PasteEntries(iPasteInfo, rElements, iPosition, iRelativePosition, rRelativePositionsOfItemWhenForwarded, rTargetAreaType)
        End If
        '
        Return rSuccessful
        '
    End Function

    ''' ****************************************************************************************************
    ''' Public Overrides Method ToDisplay
    ''' ****************************************************************************************************
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, _
                                              ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        '
        Dim rToDisplayResult As QDeToDisplayResult = QDeToDisplayResult.Display
        'NOTE :         : Temporär werden keine Elemente angezeigt
        '
        If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
            ' In the property selector context the area is suppressed; every other context uses
            ' the base decision.
            rToDisplayResult = QDeToDisplayResult.Suppress
        Else
            rToDisplayResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
        End If

        '
        Return rToDisplayResult
        '        
    End Function
    'FUN
    ''' ****************************************************************************************************
    ''' Public Overrides Method UsingAdd
    ''' ****************************************************************************************************
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)
        '
        MyBase.UsingAdd(iElement)

    End Sub
    'SUB
    ''' ****************************************************************************************************
    ''' Protected Overridable Method CopyListAdd
    ''' ****************************************************************************************************
    Protected Overrides Function CopyListAdd(ByVal iCopyMode As QDeMode, _
                                             ByVal cCopyList As QDcElement) As Boolean
        '
        MyBase.CopyListAdd(iCopyMode, cCopyList)
        '      
        Return False
        '
    End Function

End Class

''' <summary>
''' Models the static-filter area (AreaType FilterSpace) that belongs to a parent QDbFilter, and
''' decides what it loads, displays and accepts on paste. Both constructors run Init, which sets
''' type, icon, caption and owner and turns sorted display on, all between BeginInit and EndInit.
''' FromTable rebuilds the contents from cross-reference rows. ToDisplayDetail can place the
''' parent's first used filter ahead of the area's own display, and PasteAllowed matches sources
''' against the drilldowns already shown in this area's view. FindMyView and ReusableFilterGet both
''' dereference ParentFilter, so the constructor argument must not be Nothing.
''' </summary>
Friend Class QDbAreaFilterSpace
  Inherits QDbArea

  Private mParentFilter As QDbFilter

  Private Sub Init(ByVal iParentFilter As QDbFilter)
    BeginInit()

    AreaType = QDeAreaType.FilterSpace
    pIconId = QDgConstants.IconId.FilterSpace
    Text.Value = QDgGlobal.TextPool("053", "Static filter")
    mParentFilter = iParentFilter
    ' mSortedDisplay already exists at this point, because VB runs field initializers after
    ' MyBase.New and before the constructor body.
    mSortedDisplay.Value = True

    EndInit()
  End Sub 'Init

  Public Sub New(ByVal iParentFilter As QDbFilter)
    Init(iParentFilter)
  End Sub 'New

  Public Sub New(ByVal iParentFilter As QDbFilter, ByVal iUid As String)
    MyBase.New(iUid)
    Init(iParentFilter)
  End Sub 'New

  ''' <summary>
  ''' Any change to the sorted-display flag asks for a redisplay of both the text and the using
  ''' list.
  ''' </summary>
  Private Sub ValueChangedHandler(ByVal source As Object, ByVal e As QDaEventArgs) Handles mSortedDisplay.ValueChanged
    OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
  End Sub

  Public ReadOnly Property ParentFilter() As QDbFilter
    Get
      Return mParentFilter
    End Get
  End Property

  ''' <summary>
  ''' Because the field is WithEvents, assigning a new QDpBoolean through the SortedDisplay setter
  ''' moves the Handles wiring of ValueChangedHandler to the new instance.
  ''' </summary>
  Private WithEvents mSortedDisplay As New QDpBoolean(Me, "SortedDisplay")
  Public Property SortedDisplay() As QDpBoolean
    Get
      Return mSortedDisplay
    End Get
    Set(ByVal Value As QDpBoolean)
      mSortedDisplay = Value
    End Set
  End Property 'SortedDisplay

  Friend Overrides Sub FromTable( _
    ByVal isEltXRef As Communication.RZX0.RSZ_X_ELTXREF, _
    ByVal iElements As QDcElement)

    ' Each row names its target element by TELTUID. Selections rebuild themselves from the row's
    ' layout type, and every other element only has its AreaType set from it.
    Dim tEltStatic As QDbElement = iElements(isEltXRef.TELTUID)

    If TypeOf tEltStatic Is QDbSelection Then
      CType(tEltStatic, QDbSelection).FromTable(isEltXRef.LAYTP, iElements)
    Else
      tEltStatic.AreaType = QDgEnum.ToAreaType(isEltXRef.LAYTP)
    End If

    ' Only drilldowns that report IsSelectionSpace join this area's Using list; a row for any
    ' other element changes that element but not this area.
    If TypeOf tEltStatic Is QDbDrilldown Then
      Dim tEltDrill As QDbDrilldown = CType(tEltStatic, QDbDrilldown)
      If tEltDrill.IsSelectionSpace Then
        UsingAdd(tEltDrill)
      End If
    End If

  End Sub 'FromTable

  Default Public Overloads Overrides ReadOnly Property Description( _
    ByVal iDescriptionType As QDeDescriptionType) As String
    Get
      ' Only the save and save-as captions are replaced with filter wording; every other
      ' description type comes from the base area.
      Select Case iDescriptionType
        Case QDeDescriptionType.SaveCommandText
          Return QDgGlobal.TextPool("ZVT", "Save filter")
        Case QDeDescriptionType.SaveAsCommandText
          Return QDgGlobal.TextPool("ZVF", "Save filter as...")
        Case Else
          Return MyBase.Description(iDescriptionType)
      End Select
    End Get
  End Property 'Description

  Public Overrides Sub CommandAllowed( _
    ByVal iCommand As QDbCommandBase, _
    ByVal iCommandContext As QDbCommandContext, _
    ByRef cResult As QDeCommandAllowed)

    ' SelectValues is marked allowed first. The base CommandAllowed then runs with the same ByRef
    ' result for every command, this one included.
    Select Case iCommand.Name

      Case "SelectValues"
        ToCommandAllowed(True, cResult)

    End Select

    MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
  End Sub 'CommandAllowed

  ''' <summary>
  ''' Walks the parent filter's Using list in order and returns the first QDbFilter, or Nothing when
  ''' the list is empty or holds none. ToDisplayDetail displays that filter, and PasteAllowed uses
  ''' its presence to refuse a second filter.
  ''' </summary>
  Private Function ReusableFilterGet() As QDbFilter
    Dim tElement As QDbElement
    Dim tResult As QDbFilter = Nothing

    ' Use first found filter as refresh reference
    For Each tElement In ParentFilter.Using
      If TypeOf tElement Is QDbFilter Then
        tResult = CType(tElement, QDbFilter)
        Exit For
      End If
    Next

    Return tResult
  End Function 'ReusableFilterGet

  Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim tContext As QDbDisplayContext
    Dim tView As IQDView
    Dim tResult As QDeToDisplayResult

    ' In a property selector the context is replaced by a fresh one whose view key is extended
    ' with "FilterSpace". Both skip lists (the True and the False set) are copied so that no
    ' skipped element reappears.
    If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
      tContext = New QDbDisplayContext(QDeAreaType.PropertySelector)
      tContext.ViewKeyExtension = QDeAreaType.FilterSpace.ToString()
      tContext.SkipElementAddRange(iDisplayContext.SkipElements(True), True)
      tContext.SkipElementAddRange(iDisplayContext.SkipElements(False), False)
      iDisplayContext = tContext
    End If

    tResult = MyBase.ToDisplayDetail(cView, iDisplayContext)

    ' The reusable filter's view is built only in filter contexts, and only when the base returned
    ' Display; Add at index 0 puts it ahead of the area's own entries.
    If QDgGlobal.AreaChecks.AreaIsFilter(iDisplayContext) Then
      Dim tFilter As QDbFilter = ReusableFilterGet()
      If (tResult = QDeToDisplayResult.Display) AndAlso (tFilter IsNot Nothing) Then
        tView = tFilter.ToDisplay(iDisplayContext)
        cView.Add(tView, 0)
      End If
    End If

    Return tResult
  End Function 'ToDisplayDetail

  Public Overrides Function FindMyView(ByVal iAreaType As QDeAreaType) As IQDView

    Dim tView As IQDView = MyBase.FindMyView(iAreaType)

    If tView Is Nothing Then
      ' The fallback asks the parent for a view of this area's own AreaType, not of iAreaType.
      tView = ParentFilter.FindMyView(AreaType)
    End If

    Return tView
  End Function 'FindMyView

  Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions

    'check for each pastable element type
    Dim tResult As QDeRelativePositions = QDeRelativePositions.Nil
    Dim tChar As QDbCharacteristic = Nothing
    Dim dView As IQDView
    Dim tview As QDbViewNode
    Dim bIsNotChildOfItself As Boolean = True
    Dim bCheckDuplicate As Boolean = True

    ' Only sources from the dynamic-filter or InfoProvider areas are judged here, and they never
    ' reach the base check. Structures always give Nil. Attributes and sources from other areas
    ' fall through to MyBase.PasteAllowed.
    If cPasteInfo.SourceAvailable Then

      If Not cPasteInfo.SourceIsAttribute() Then

        Select Case cPasteInfo.SourceAreaType

          Case QDeAreaType.FilterState, QDeAreaType.InfoProvider
            dView = FindMyView(AreaType)

            If cPasteInfo.SourceIsValueType() Then
              ' If the source is the current member, bCheckDuplicate becomes False and the result
              ' stays Nil, unless the keyfigure rule below recomputes the flag.
              tChar = CType(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView)

              ' Allow paste of current member once only
              bCheckDuplicate = Not cPasteInfo.SourceIsCurrentMember()

            ElseIf cPasteInfo.SourceIsRange() Then
              ' The cast assumes the range's selection is a QDbDrilldown.
              tChar = CType(CType(cPasteInfo.Source, QDbRange).Selection, QDbDrilldown).Characteristic

            ElseIf cPasteInfo.SourceIsFilter() Then
              ' A filter may be pasted only while the parent uses none. tChar stays Nothing, so
              ' the loop below can match only a drilldown without a characteristic, and otherwise
              ' Append is tried.
              bCheckDuplicate = (ReusableFilterGet() Is Nothing)
            End If

            bIsNotChildOfItself = False 'always display multiple instances 

            ' Cannot paste calculated KF into FISP if:
            ' - query is formula variables query, or
            ' - multiple KF have been selected already over all components 
            If tChar Is QDmMetaBase.MetaKeyfigure Then
              ' This overrides any earlier flag. Example: a sheet that is not keyfigure-based with
              ' two selected source views gives True, then False, so the result is Nil.
              bCheckDuplicate = Not cPasteInfo.ApplicationData.Query.Sheet.IsKeyfigure
              If bCheckDuplicate Then
                bCheckDuplicate = (cPasteInfo.SourceViews.Count = 1)
              End If
            End If

            If bCheckDuplicate Then
              ' The first dependent drilldown on the same characteristic is offered as a DropIn
              ' target. Append to the area view is tried only if that left Nil or no drilldown
              ' matched.
              For Each tview In dView.Deps()
                If TypeOf tview.ModelObject Is QDbDrilldown AndAlso _
                   CType(tview.ModelObject, QDbDrilldown).Characteristic Is tChar Then
                  tResult = DoDefaultPasteAllowed(tview, cPasteInfo, QDeRelativePositions.DropIn, cPasteInfo.NewTargetView)
                  Exit For
                End If
              Next
              If tResult = QDeRelativePositions.Nil Then
                tResult = DoDefaultPasteAllowed(dView, cPasteInfo, QDeRelativePositions.Append, cPasteInfo.NewTargetView)
              End If
            End If
        End Select
      End If


      If cPasteInfo.SourceIsStructure() Then
        bIsNotChildOfItself = False
        tResult = QDeRelativePositions.Nil
      End If


      If bIsNotChildOfItself Then
        tResult = MyBase.PasteAllowed(cPasteInfo)
      End If


    End If

    Return tResult
  End Function 'PasteAllowed

  Public Overrides ReadOnly Property IsKeyfigure() As Boolean
    Get
      Dim tResult As Boolean = False
      Dim tElement As QDbElement

      ' True as soon as any used element is a key figure; an empty Using list gives False.
      For Each tElement In [Using]
        If tElement.IsKeyfigure Then
          tResult = True
          Exit For
        End If
      Next

      Return tResult
    End Get
  End Property
End Class 'QDbAreaFilterSpace

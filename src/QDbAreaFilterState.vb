' Defines two areas. The first is the dynamic-filter area (AreaType FilterState) of a parent
' QDbFilter. It is set up like the static-filter area, but FromTable keeps only drilldowns flagged
' IsSelectionState, and ToTable writes cross-reference rows with increasing flat positions. Its
' ToDisplayDetail always tries to place the parent's first used filter ahead of the area's own
' display, and PasteAllowed accepts dynamic entries from the static-filter or InfoProvider areas
' while refusing structures and key figures. The second, QDbAreaQueryVariable, rebuilds its Using
' list from the owning query's input variables and key date, and marks the query changed whenever
' one of its elements changes.
Imports QueryDesigner.Common.UtilitiesAPI

Imports BExBase = QueryDesigner.Base.com.sap.bi.et.QueryDesigner.Base

Friend Class QDbAreaFilterState
  Inherits QDbArea

  Private mParentFilter As QDbFilter

  ''' <summary>
  ''' The same Init serves both constructors; the uid overload only passes the uid to the base
  ''' constructor first.
  ''' </summary>
  Private Sub Init(ByVal iParentFilter As QDbFilter)
    BeginInit()

    AreaType = QDeAreaType.FilterState
    pIconId = QDgConstants.IconId.FilterState
    Text.Value = QDgGlobal.TextPool("054", "Dynamic filter")
    mParentFilter = iParentFilter
    ' mSortedDisplay is already created here, because field initializers run before the
    ' constructor body.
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
  ''' Any change of the sorted-display flag asks for a redisplay of both text and using list.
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
  ''' WithEvents means a QDpBoolean assigned through the setter takes over the ValueChanged wiring.
  ''' </summary>
  Private WithEvents mSortedDisplay As New QDpBoolean(Me, "SortedDisplay")
  Public Property SortedDisplay() As QDpBoolean
    Get
      Return mSortedDisplay
    End Get
    Set(ByVal Value As QDpBoolean)
      mSortedDisplay = Value
    End Set
  End Property


  Friend Overrides Sub FromTable( _
    ByVal isEltXRef As Communication.RZX0.RSZ_X_ELTXREF, _
    ByVal iElements As QDcElement)

    ' The row's TELTUID selects the element. Selections rebuild from the layout type, and other
    ' elements just take it as their AreaType.
    Dim tEltDynamic As QDbElement = iElements(isEltXRef.TELTUID)

    If TypeOf tEltDynamic Is QDbSelection Then
      CType(tEltDynamic, QDbSelection).FromTable(isEltXRef.LAYTP, iElements)
    Else
      tEltDynamic.AreaType = QDgEnum.ToAreaType(isEltXRef.LAYTP)
    End If

    If TypeOf tEltDynamic Is QDbDrilldown Then
      Dim tEltDrill As QDbDrilldown = CType(tEltDynamic, QDbDrilldown)
      ' Only drilldowns flagged IsSelectionState are added to Using, so one table can feed both
      ' filter areas without overlap on this flag.
      If tEltDrill.IsSelectionState Then
        UsingAdd(tEltDrill)
      End If
    End If

  End Sub 'FromTable


  Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal iTarget As QDbElement, ByRef cPosition As Integer, ByVal itEltXRef As Communication.RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

    Dim tEltXRef As Communication.RZX0.RSZ_X_ELTXREF = Nothing

    ' A private target writes through its own ToTable overload with 0 and the whole table. No row
    ' is created here, and cPosition is not advanced.
    If iTarget.IsPrivate Then
      iTarget.ToTable(iSource, 0, itEltXRef, iToTableInfo)
    Else
      tEltXRef = CreateXREFLine(itEltXRef, iSource, iTarget, iToTableInfo)
      ' Because the position is advanced before it is written and is passed ByRef, a caller
      ' starting at 0 gets 1 on the first row and sees 1 afterwards. The next public element then
      ' gets 2.
      cPosition += 1
      tEltXRef.FLAT_POSN = QDgEnum.ToAbap(cPosition, 10)

      iTarget.ToTable(iSource, tEltXRef, iToTableInfo)
    End If

    'Container_ID does not depend on the Generation_Number, so 0 is used !
    Return True 'ret. nothing important
  End Function 'ToTable


  Default Public Overloads Overrides ReadOnly Property Description( _
    ByVal iDescriptionType As QDeDescriptionType) As String
    Get
      ' Only the two save captions are replaced; the base provides every other description type.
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

    ' SelectValues is set allowed; afterwards the base runs on the same ByRef result for all
    ' commands.
    Select Case iCommand.Name

      Case "SelectValues"
        ToCommandAllowed(True, cResult)

    End Select

    MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
  End Sub 'CommandAllowed


  ' Copied from QDbAreaFilterSpace
  Private Function ReusableFilterGet() As QDbFilter
    ' Returns the first QDbFilter in the parent's Using list, or Nothing when there is none.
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


  Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, _
    ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    ' Pure delegation; the header display is the base one.
    Return MyBase.ToDisplayHeader(cView, iDisplayContext)
  End Function 'ToDisplayHeader

  Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Dim tFilter As QDbFilter = Nothing
    Dim tView As IQDView
    Dim tResult As QDeToDisplayResult
    Dim tContext As QDbDisplayContext

    ' A property selector gets a fresh context keyed with "FilterState", and both skip lists are
    ' carried over.
    If iDisplayContext.AreaType = QDeAreaType.PropertySelector Then
      tContext = New QDbDisplayContext(QDeAreaType.PropertySelector)
      tContext.ViewKeyExtension = QDeAreaType.FilterState.ToString()
      tContext.SkipElementAddRange(iDisplayContext.SkipElements(True), True)
      tContext.SkipElementAddRange(iDisplayContext.SkipElements(False), False)
      iDisplayContext = tContext
    End If

    tResult = MyBase.ToDisplayDetail(cView, iDisplayContext)

    ' If FISP contains dynamic selections, FISP filters must be displayed
    tFilter = ReusableFilterGet()
    ' Unlike the static-filter area, no filter-context check applies here; any context whose base
    ' result is Display gets the reusable filter's view at index 0.
    If (tResult = QDeToDisplayResult.Display) AndAlso (tFilter IsNot Nothing) Then
      tView = tFilter.ToDisplay(iDisplayContext)
      cView.Add(tView, 0)
    End If

    Return tResult
  End Function 'ToDisplayDetail

  Public Overrides Function FindMyView(ByVal iAreaType As QDeAreaType) As IQDView
    Dim tView As IQDView = MyBase.FindMyView(iAreaType)

    If tView Is Nothing Then
      ' The fallback asks the parent for a view of this area's own type, regardless of iAreaType.
      tView = ParentFilter.FindMyView(AreaType)
    End If

    Return tView
  End Function 'FindMyView

  Public Overrides Function PasteAllowed( _
    ByVal cPasteInfo As QDbPasteInfo) _
    As QDeRelativePositions

    'check for each pastable element type
    Dim tResult As QDeRelativePositions = QDeRelativePositions.Nil
    Dim tChar As QDbCharacteristic
    Dim dView, view As IQDView
    Dim bCheckChildren As Boolean = True
    Dim bSuitable As Boolean = True

    If cPasteInfo.SourceAvailable Then


      If Not cPasteInfo.SourceIsAttribute() Then

        Select Case cPasteInfo.SourceAreaType

          ' Entries from the static-filter or InfoProvider areas are judged here; attributes and
          ' other areas go straight to the base check below.
          Case QDeAreaType.FilterSpace, QDeAreaType.InfoProvider
            tChar = Nothing

            dView = FindMyView(AreaType)

            ' Structures and key figures give Nil, and bCheckChildren is cleared so the base
            ' cannot allow them.
            If cPasteInfo.SourceIsStructure() OrElse cPasteInfo.SourceIsKeyfigure() Then
              ' Not allowed
              bCheckChildren = False
              bSuitable = False
              tResult = QDeRelativePositions.Nil
            Else
              ' A current member makes bSuitable False and leaves Nil here, but bCheckChildren
              ' stays True, so the base check still decides.
              If cPasteInfo.SourceIsValueType() Then
                tChar = CType(cPasteInfo.Source, IQDValueType).DisplayCharacteristic(cPasteInfo.SourceView)
                ' Cannot paste the same member twice
                bSuitable = Not cPasteInfo.SourceIsCurrentMember()
              ElseIf cPasteInfo.SourceIsRange() Then
                ' The cast assumes the range's selection is a QDbDrilldown.
                tChar = CType(CType(cPasteInfo.Source, QDbRange).Selection, QDbDrilldown).Characteristic
              ElseIf cPasteInfo.SourceIsFilter() Then
                ' A second filter is refused when the parent already uses one. In either case the
                ' base is never consulted for filters.
                bSuitable = (ReusableFilterGet() Is Nothing)
                ' Do not check for member duplication
                bCheckChildren = False
              End If

              If bSuitable Then
                ' The first dependent drilldown on the same characteristic is offered for DropIn;
                ' Append on the area view is the fallback when that gives Nil.
                For Each view In dView.Deps()
                  If TypeOf view.ModelObject Is QDbDrilldown AndAlso _
                     CType(view.ModelObject, QDbDrilldown).Characteristic Is tChar Then
                    tResult = DoDefaultPasteAllowed(view, cPasteInfo, QDeRelativePositions.DropIn, cPasteInfo.NewTargetView)
                    Exit For
                  End If
                Next
                If tResult = QDeRelativePositions.Nil Then
                  tResult = DoDefaultPasteAllowed(dView, cPasteInfo, QDeRelativePositions.Append, cPasteInfo.NewTargetView)
                End If
              End If
            End If
        End Select

      End If

      ' Example: an InfoProvider value that is the current member leaves Nil with bCheckChildren
      ' True, so MyBase.PasteAllowed gives the final answer.
      If bCheckChildren Then
        If tResult = QDeRelativePositions.Nil Then
          tResult = MyBase.PasteAllowed(cPasteInfo)
        End If
      End If

    End If

    Return tResult

  End Function 'PasteAllowed

End Class 'QDbAreaFilterState


''' <summary>
''' An area whose contents follow a query's input variables, recomputed through UsingRefreshGet.
''' </summary>
Friend Class QDbAreaQueryVariable
  Inherits QDbArea

  ''' <summary>
  ''' May stay Nothing. UsingRefreshGet then leaves both collections as the caller passed them.
  ''' </summary>
  Private mQuery As QDbQuery = Nothing

  Public Sub New( _
    ByVal iText As String, _
    ByVal iIconId As Integer, _
    ByVal iAreaType As QDeAreaType, _
    ByVal iQuery As QDbQuery)

    MyBase.New(iText, iIconId, iAreaType)
    mQuery = iQuery
  End Sub 'New

  Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, ByVal eElementsNew As QDcElement)
    ' Calculate delta between public query variables and area elements for given visibility

    Dim tEltDelta As QDbElement = Nothing
    Dim tVar As QDbVariable = Nothing
    Dim tEltsPublic As QDcElement

    If Not mQuery Is Nothing Then
      ' UsingDeep is read before clearing, and the two collections are emptied so nothing the
      ' caller left in them mixes into the delta.
      tEltsPublic = mQuery.UsingDeep()

      eElementsOld.Clear()
      eElementsNew.Clear()

      ' Old: Elements belonging to area
      For Each tEltDelta In [Using]
        ' The old set is exactly the current Using list.
        eElementsOld.Add(tEltDelta, True)
      Next

      ' New: Public variables, regarding selected visibility
      For Each tEltDelta In tEltsPublic
        If TypeOf tEltDelta Is QDbVariable Then
          tVar = CType(tEltDelta, QDbVariable)
          ' Only variables whose VarInput value is True enter the new set, so switching it off
          ' drops the variable from the area on the next refresh.
          If tVar.VarInput.Value Then
            eElementsNew.Add(tVar, True)
          End If
        End If
      Next

      ' New: Optional date variable
      If TypeOf mQuery.KeyDate.Value Is QDbVariable Then
        ' The key date counts only when its value is a QDbVariable; Nothing or any other value
        ' adds nothing.
        eElementsNew.Add(CType(mQuery.KeyDate.Value, QDbVariable), True)
      End If
    End If
  End Sub 'UsingRefreshGet

  Protected Overrides Sub OnElementChanged(ByVal iEventArgs As QDaChangeDetailEventArgs)
    ' The base handling runs first, and then the owning query's Changed flag is raised for every
    ' element change in this area.
    MyBase.OnElementChanged(iEventArgs)
    ' Set query as "reorganization necessary"
    mQuery.Changed(False) = True
  End Sub 'OnElementChanged

End Class 'QDbAreaQueryVariable

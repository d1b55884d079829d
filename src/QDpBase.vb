''' <summary>
''' Two enumerated properties that together describe zero suppression: the mode (none, active, or
''' active for all values) and where it applies (rows, columns, or both). Both are carried in one
''' combined code. Each AbapValue setter decodes that code into its own part, and each ToAbap
''' encodes its own value together with the other object's into one code. The two encoders agree on
''' most codes but differ for mode None and for all values on rows and columns. Checks are allowed
''' only when the owner is a QDbQuery.
''' </summary>
Friend Class QDpZeroSuppression
  Inherits QDpEnumeratorBase

  '-------------------------------------------------------------------------------------------------
  'constants
  '---------
  Private Const cPropertyName As String = "ZeroSuppression"

  'Zero supression or empty rows
  Public Const None As String = "0"
  Public Const Active As String = "1"
  Public Const ActiveAllValues As String = "2"

  'initialization
  '--------------
  Protected Overrides Sub Init()
    pValuesAllowedRestricted = False
    pCharacteristic = QDmMetaBase.MetaZeroSuppression
    pDisplayText = QDgGlobal.TextPool("288", "Zero suppression")
  End Sub

  '-------------------------------------------------------------------------------------------------
  'standard functions
  '------------------
  Public Sub New(ByVal iOwner As IQDNamedObject)
    MyBase.New(iOwner, cPropertyName)
  End Sub

  Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
    MyBase.New(iOwner, iPropertyName)
  End Sub

  Public Overrides Property AbapValue() As String
    Get
      ' Returns the stored mode as it is, so after setting "3" the getter reads "1", not "3".
      Dim lValue As String = MyBase.Value
      Return lValue
    End Get

    Set(ByVal value As String)
      Dim lValue As String
      Dim lInputValue As String = value

      ' Decodes only the mode part of the combined code. For example, "6" and "X" both give
      ' ActiveAllValues "2", while "" and any unlisted code give None "0".
      Select Case lInputValue
        Case "0", ""
          'None
          lValue = "0"
        Case "1", "3", "4"
          'Active
          lValue = "1"
        Case "2", "5", "6", "7", "8", "X"
          'Active all values
          lValue = "2"
        Case Else
          lValue = "0"
      End Select

      MyBase.Value = lValue
    End Set
  End Property

  ''' <summary>
  ''' Builds the combined code from this mode and the given usage. Feeding the result back into
  ''' both AbapValue setters restores both values. For example, Active on columns gives "1", which
  ''' the setters read as Active and Cols.
  ''' </summary>
  Public Overridable Function ToAbap(ByVal iZeroSuppressionUsage As QDpZeroSuppressionUsage) As String

    ' The usage is read through its AbapValue getter, which returns its stored value.
    Dim lZeroSuppression As String = Value
    Dim lZeroSuppressionUsage As String = iZeroSuppressionUsage.AbapValue
    Dim lAbap As String = ""

    ' Nil usage is encoded the same as Rows, so Active with Nil gives "3". Mode None gives "" for
    ' every usage, and a mode outside the three constants also gives "".
    If lZeroSuppressionUsage = QDpZeroSuppressionUsage.Rows OrElse lZeroSuppressionUsage = QDpZeroSuppressionUsage.Nil Then
      If lZeroSuppression = QDpZeroSuppression.Active Then
        lAbap = "3"
      ElseIf lZeroSuppression = QDpZeroSuppression.None Then
        lAbap = ""
      ElseIf lZeroSuppression = QDpZeroSuppression.ActiveAllValues Then
        lAbap = "6"
      End If

    ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.Cols Then
      If lZeroSuppression = QDpZeroSuppression.Active Then
        lAbap = "1"
      ElseIf lZeroSuppression = QDpZeroSuppression.None Then
        lAbap = ""
      ElseIf lZeroSuppression = QDpZeroSuppression.ActiveAllValues Then
        lAbap = "2"
      End If

    ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.RowsAndCols Then
      If lZeroSuppression = QDpZeroSuppression.Active Then
        lAbap = "4"
      ElseIf lZeroSuppression = QDpZeroSuppression.None Then
        lAbap = ""
      ElseIf lZeroSuppression = QDpZeroSuppression.ActiveAllValues Then
        lAbap = "X"
      End If

    End If

    Return lAbap

  End Function

  ''' <summary>
  ''' Checks are allowed only when the owner is a QDbQuery.
  ''' </summary>
  Public Overrides Function IsCheckAllowed() As Boolean
    Return TypeOf pOwner Is QDbQuery
  End Function

End Class


Friend Class QDpZeroSuppressionUsage
  Inherits QDpEnumeratorBase

  '-------------------------------------------------------------------------------------------------
  'constants
  '---------
  Private Const cPropertyName As String = "ZeroSuppressionUsage"

  'Zero supression or empty rows
  Public Const Nil As String = ""
  Public Const Rows As String = "0"
  Public Const Cols As String = "1"
  Public Const RowsAndCols As String = "2"

  'initialization
  '--------------
  Protected Overrides Sub Init()
    pValuesAllowedRestricted = False
    pCharacteristic = QDmMetaBase.MetaZeroSuppressionUsage
    pDisplayText = QDgGlobal.TextPool("289", "Affects")
  End Sub


  '-------------------------------------------------------------------------------------------------
  'standard functions
  '------------------
  Public Sub New(ByVal iOwner As IQDNamedObject)
    MyBase.New(iOwner, cPropertyName)
  End Sub

  Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
    MyBase.New(iOwner, iPropertyName)
  End Sub

  Public Overrides Property AbapValue() As String
    Get
      Dim lValue As String = MyBase.Value
      Return lValue
    End Get

    Set(ByVal value As String)
      Dim lValue As String
      Dim lInputValue As String = value

      ' Reads the same combined code as the mode decoder, but here "0" means no suppression and
      ' clears the usage to Nil. For example, "5" gives RowsAndCols "2", and the mode decoder
      ' reads "5" as ActiveAllValues.
      Select Case lInputValue
        Case "0"
          'None
          lValue = ""
        Case "3", "6"
          'Rows
          lValue = "0"
        Case "1", "2"
          'Columns
          lValue = "1"
        Case "4", "5", "7", "8", "X"
          'Rows and columns
          lValue = "2"
        Case Else
          lValue = ""
      End Select

      MyBase.Value = lValue
    End Set
  End Property

  Public Overridable Function ToAbap(ByVal iZeroSuppression As QDpZeroSuppression) As String

    Dim lZeroSuppression As String = iZeroSuppression.AbapValue
    Dim lZeroSuppressionUsage As String = Value
    Dim lAbap As String = ""

    ' Mode None encodes as "0" whatever the usage, whereas the mode's own ToAbap returns "" for
    ' it.
    If lZeroSuppression = QDpZeroSuppression.None Then
      lAbap = "0"

    ElseIf lZeroSuppression = QDpZeroSuppression.Active Then
      If lZeroSuppressionUsage = QDpZeroSuppressionUsage.Rows Then
        lAbap = "3"
      ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.Cols Then
        lAbap = "1"
      ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.RowsAndCols Then
        lAbap = "4"
      End If

    ElseIf lZeroSuppression = QDpZeroSuppression.ActiveAllValues Then
      ' Both axes give "8" here, while the mode's ToAbap gives "X". Both setters decode each of
      ' the two codes to ActiveAllValues with RowsAndCols.
      If lZeroSuppressionUsage = QDpZeroSuppressionUsage.Rows Then
        lAbap = "6"
      ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.Cols Then
        lAbap = "2"
      ElseIf lZeroSuppressionUsage = QDpZeroSuppressionUsage.RowsAndCols Then
        lAbap = "8"
      End If

    End If

    ' Empty when the usage is Nil or unknown and the mode is active, and also for any mode outside
    ' the three constants.
    Return lAbap

  End Function

  ''' <summary>
  ''' Checks are allowed only when the owner is a QDbQuery.
  ''' </summary>
  Public Overrides Function IsCheckAllowed() As Boolean
    Return TypeOf pOwner Is QDbQuery
  End Function

End Class

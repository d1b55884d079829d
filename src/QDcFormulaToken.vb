''' <summary>
''' Typed collection of QDbFormulaToken entries that is marked as holding query elements. In the
''' formula editing area it is shown through a token view instead of the base view. ElementsGet
''' pulls out the element behind each token that passes a type check.
''' </summary>
Friend Class QDcFormulaToken
    Inherits QDcCollectionBase
    ''' <summary>
    ''' Shared across all instances and typed as QDcElement, not as this collection.
    ''' </summary>
    Public Shared Empty As New QDcElement("QDcElement-Empty instance")
    Private Sub Init()
        Me.IsContainingQueryElements = True
    End Sub
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        Init()
    End Sub
    ''' <summary>
    ''' Duplicates are always refused, and Insert also passes False.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbFormulaToken) As Integer
        Return MyBase.Add(iValue, False)
    End Function
    Public Sub Remove(ByVal iValue As QDbFormulaToken)
        MyBase.Remove(iValue)
    End Sub
    Public Function Contains(ByVal iValue As QDbFormulaToken) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbFormulaToken)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbFormulaToken
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbFormulaToken)
        End Get
        Set(ByVal Value As QDbFormulaToken)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbFormulaToken
        Get
            Return DirectCast(MyBase.Item(iKey), QDbFormulaToken)
        End Get
        Set(ByVal Value As QDbFormulaToken)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDbFormulaToken) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
    Public Overrides Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As IQDView
        Dim vReturn As IQDView
        'For the view, QDbViewToken is appropriate
        If iDisplayContext.AreaType = QDeAreaType.FormulaEdit Then
            vReturn = QDbViewToken.Create(iDisplayContext, Me.ViewPoolId(iDisplayContext) & iKeyExtension)
            vReturn.ModelObject = Me
        Else
            vReturn = MyBase.ToDisplayViewGet(iDisplayContext, iKeyExtension)
        End If
        Return vReturn
    End Function
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        Dim vValue As QDbFormulaToken
        For Each vValue In Me
            ' Tokens whose model object fails the IsType check are skipped, so cElements receives
            ' only model objects cast to QDbElement, appended in token order.
            If QDgGlobal.TypeChecks.IsType(vValue.ModelObject, iType, True) Then
                cElements.Add(CType(vValue.ModelObject, QDbElement), True)
            End If
        Next
    End Sub
End Class

Option Explicit On
Option Strict On

''' <summary>
''' Context for the Command Execution and State Retrieval for the Command Handling
''' </summary>
Friend Class QDbCommandContext
    Implements ICloneable, IComparable

#Region " Public Instance Variables "

    ''' <summary>
    ''' Command settings: Area in which command is executed.
    ''' </summary>
    ''' <remarks></remarks>
    Public AreaType As QDeAreaType

    ''' <summary>
    ''' Views on which command is executed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Views As QDcView

    ''' <summary>
    ''' Command settings: Command Productive Command or Cut
    ''' </summary>
    ''' <remarks></remarks>
    Public IsCut As Boolean

#End Region

#Region " Constructor's "

    ''' <summary>
    ''' <c>QDbCommandContext</c> default constructor
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Views stays Nothing here; ViewsCount reports 0 for that case.
        AreaType = QDeAreaType.Nil
    End Sub

    ''' <summary>
    ''' Contructor of a <c>QDbCommandContext</c> with context's 
    ''' - AreaType
    ''' - Views
    ''' </summary>
    ''' <param name="iAreaType"></param>
    ''' <param name="iViews"></param>
    Public Sub New(ByVal iAreaType As QDeAreaType, ByVal iViews As QDcView)
        ' The collection is stored as passed, so later changes by the caller show up in this
        ' context.
        AreaType = iAreaType
        Views = iViews
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Returns the first view addressed in the command. Returns nothing if no view has
    ''' been set.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FirstView() As IQDView
        Get
            FirstView = Nothing
            If ViewsCount > 0 Then
                FirstView = Views.Item(0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the single view addressed in the view. Returns nothing if the
    ''' number of views unequal 1.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property View() As IQDView
        Get
            View = Nothing
            ' With two or more views this returns Nothing even though HasViews is True.
            If ViewsCount = 1 Then
                View = Views.Item(0)
            End If
        End Get
        Set(ByVal Value As IQDView)
            ' Assigning Nothing leaves the current views unchanged; any other value replaces
            ' the whole collection with one holding just that view.
            If Not Value Is Nothing Then
                Views = New QDcView("QDbCommandContext::View")
                Views.Add(Value, False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of views in the context
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ViewsCount() As Integer
        Get
            If Views Is Nothing Then
                ViewsCount = 0
            Else
                ViewsCount = Views.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' <c>True</c> if there are views addressed in the command, <c>False</c>
    ''' otherwise.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property HasViews() As Boolean
        Get
            HasViews = ViewsCount > 0
        End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' <c>Clone</c> function implementation for <c>IClonable</c>.
    ''' Generates a deep copy of the Command.
    ''' </summary>
    ''' <returns>deep copy</returns>
    ''' <remarks></remarks>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim lNewCommandContext As QDbCommandContext

        ' MemberwiseClone copies AreaType and IsCut but would share the Views reference, so it
        ' is replaced below with Views.Clone.
        lNewCommandContext = CType(MemberwiseClone(), QDbCommandContext)

        ' deep copy
        If Not Me.Views Is Nothing Then
            lNewCommandContext.Views = CType(Me.Views.Clone(), QDcView)
        End If

        Return lNewCommandContext
    End Function

    Public Function IsEqualTo(ByVal iCommandContext As QDbCommandContext) As Boolean

        If Not iCommandContext Is Nothing Then
            IsEqualTo = ViewsCount = iCommandContext.ViewsCount
            If IsEqualTo Then
                ' Only the view count and the identity of the first view are compared;
                ' AreaType, IsCut and later views are ignored, and a Nothing argument returns
                ' False.
                IsEqualTo = FirstView Is iCommandContext.FirstView
            End If
        End If

    End Function

    Public Function Contains(ByVal iDisplayable As IQDDisplayable) As Boolean
        If Views Is Nothing Then Return False
        For Each lView As IQDView In Views
            ' A match is by model object, so any view showing the given object counts.
            If lView.ModelObject Is iDisplayable Then
                Return True
            End If
        Next lView
    End Function

    Public Function Contains(ByVal iView As IQDView) As Boolean
        If Views Is Nothing Then Return False
        For Each lView As IQDView In Views
            If lView Is iView Then
                Contains = True
            End If
        Next lView
    End Function

    Public Overridable ReadOnly Property DisplayText() As String
        Get
            If ViewsCount = 0 Then
                DisplayText = "no objects"
            ElseIf ViewsCount = 1 Then
                DisplayText = View.Text
            Else
                ' For example, three views give "3 objects".
                DisplayText = ViewsCount.ToString & " objects"
            End If
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        ' The result is either 0 (same area, count and model objects) or 1; it is never
        ' negative, so it only signals equal versus different, and a Nothing argument yields
        ' 1.
        CompareTo = 1
        Dim lOtherCT As QDbCommandContext = Nothing
        lOtherCT = CType(obj, QDbCommandContext)

        If lOtherCT Is Nothing Then
            Return CompareTo
        End If

        ' Unlike IsEqualTo, the area type counts here.
        If Me.AreaType = lOtherCT.AreaType AndAlso Me.ViewsCount = lOtherCT.ViewsCount Then
            Dim i As Integer
            Dim lIsEqual As Boolean = True
            For i = 0 To ViewsCount - 1
                ' Views are matched by position and by model object, not by view identity, so
                ' two contexts holding different views of the same objects in the same order
                ' compare as 0.
                If Not Views.Item(i).ModelObject Is lOtherCT.Views.Item(i).ModelObject Then
                    lIsEqual = False
                    Exit For
                End If
            Next
            If lIsEqual Then
                CompareTo = 0
            End If
        End If

    End Function

#End Region

End Class

Option Strict On
Option Explicit On 


Friend Class QDbDimension
    Inherits QDbGroup    ' Empty instance for static list sharing

    ' Empty instance for static list sharing
    Public Shared Empty As QDbDimension = New QDbDimension
    Public Overrides Function EmptyInstance() As QDbElement
        ' Always returns the same shared object, so any change to it is seen by every caller.
        Return Empty
    End Function   ' static object

#Region "Init"
    Private Sub Init()
        pElementType = QDeElementType.Dimension         ' initialize element's type
        pElementSubType = QDeElementType.Dimension      ' Same as type in our case
        pIconId = QDgConstants.IconId.Dimension         ' set ImageId for this object
    End Sub

#End Region

    ' CTOR
    Public Sub New()               ' Standard CTOR
        MyBase.New()
        ' Runs after the base constructor, so these values replace any the base set; both
        ' constructors must call it.
        Init()
    End Sub

    ' CTOR
    Public Sub New(ByVal iUid As String)   ' used for dynamic objects
        MyBase.New(iUid)
        Init()
    End Sub


End Class

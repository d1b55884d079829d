''' <summary>
''' Where an exception shows on the data cells, keyed by the QDpExceptionPresentationOnCells codes.
''' </summary>
Friend Class QDmExceptionPresentationOnCells
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name handed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1EXCEPTION_PRESENTATION_ON_CELLS"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Gives back the registered object if there is one, or a newly built one; CreateTypeCheck is
    ''' called on it before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmExceptionPresentationOnCells
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmExceptionPresentationOnCells
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmExceptionPresentationOnCells))
        Return CType(lInfoObject, QDmExceptionPresentationOnCells)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Runs only when the base load returns False, then marks Values.Loaded so the result on
        ' this path is True.
        If Not MyBase.LoadValues() Then
            ' The first entry's key is the empty string, unlike the word keys ALL and SELECTED
            ' that follow.
            CreateValue("", "Evaluated structure members")
            CreateValue("ALL", "All structure members")
            CreateValue("SELECTED", "Selected structure member")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class

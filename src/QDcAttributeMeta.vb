''' <summary>
''' Typed collection of QDbAttributeMeta entries bound to one characteristic through the QDcValue
''' base. The typed members forward to the base. GetValues fills the collection by asking the
''' characteristic for its attributes, then requests a redisplay.
''' </summary>
Friend Class QDcAttributeMeta
    Inherits QDcValue
    Public Sub New(ByVal iCharactersitic As QDbCharacteristic, ByVal iDebugId As String)
        MyBase.New(iCharactersitic, iDebugId)
    End Sub
    ''' <summary>
    ''' The one-argument form refuses duplicates; the overload below lets the caller choose.
    ''' </summary>
    Public Overloads Function Add(ByVal iValue As QDbAttributeMeta) As Integer
        Return MyBase.Add(iValue, False)
    End Function
    Public Overloads Function Add(ByVal iValue As QDbAttributeMeta, ByVal iWithDuplicates As Boolean) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function
    Public Sub Remove(ByVal iValue As QDbAttributeMeta)
        MyBase.Remove(iValue)
    End Sub
    Public Overloads Function Contains(ByVal iValue As QDbAttributeMeta) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbAttributeMeta)
        ' Unlike the sibling collections, no duplicates flag is passed here, so the base's
        ' two-argument Insert decides.
        MyBase.Insert(iIndex, iValue)
    End Sub
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbAttributeMeta
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbAttributeMeta)
        End Get
        Set(ByVal Value As QDbAttributeMeta)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbAttributeMeta
        Get
            Return DirectCast(MyBase.Item(iKey), QDbAttributeMeta)
        End Get
        Set(ByVal Value As QDbAttributeMeta)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDbAttributeMeta) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
    ''' <summary>
    ''' Loading happens only when nothing is loaded yet or iReload is True, and pLoaded keeps the
    ''' characteristic's result. The redisplay request fires on every call, even when no load took
    ''' place, and the returned flag is the stored one.
    ''' </summary>
    Public Overrides Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean
        If Not Loaded Or iReload Then
            pLoaded = Me.Characteristic.GetAttributes(iReload)
        End If
        OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
        Return pLoaded
    End Function
End Class

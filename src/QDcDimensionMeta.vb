Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcDimensionMeta"

''' <summary>
''' collection containing QDbDimensionMeta entries
''' </summary>
Friend Class QDcDimensionMeta : Inherits QDcCollectionBase
    ' ===================
    ' === Constructor ===
    ' ===================

    ''' <summary>Private: init</summary>
    Private Sub Init()
        ' === Display ===
        Me.Bold = True                                                               ' display view name as parent in bold
    End Sub

    ''' <summary>Constructor</summary>
    ''' <param name="iDebugId">debug id</param>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)                                                         ' let the base constructor do his work

        ' Init runs after the base constructor, so the bold setting replaces any default the
        ' base assigns.
        Me.Init()
    End Sub

    ''' <summary>Constructor</summary>
    ''' <param name="iCollectionParent">owner of this collection</param>
    ''' <param name="iDebugId">debug id</param>
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)                                      ' let the base constructor do his work

        ' Both constructors call Init, so every instance is shown in bold whichever
        ' constructor is used.
        Me.Init()
    End Sub

#Region "IList Members"
    ''' <summary>adds a new QDbDimensionMeta object</summary>
    ''' <param name="iValue">dimension meta to be added</param>
    ''' <returns>Index of value in the collection</returns>
    Public Overloads Function Add(ByVal iValue As QDbDimensionMeta) As Integer
        ' The two-argument Add is not declared here, so this call reaches the base overload
        ' with duplicates disallowed.
        Return Me.Add(iValue, False)
    End Function

    ''' <summary>removes a QDbDimensionMeta object</summary>
    ''' <param name="iValue">dimension meta to be removed</param>
    Public Shadows Sub Remove(ByVal iValue As QDbDimensionMeta)
        MyBase.Remove(iValue)
    End Sub

    ''' <summary>based on query value object, the method responds to whether that dimenion exists.</summary>
    ''' <param name="iValue">dimension meta to be checked for existence</param>
    ''' <returns>true if dimension exists. False otherwise</returns>
    Public Shadows Function Contains(ByVal iValue As QDbValue) As Boolean
        ' Accepts any QDbValue, not only a QDbDimensionMeta. Shadows hides all base Contains
        ' overloads from callers holding this type.
        Return MyBase.Contains(iValue)
    End Function

    ''' <summary>inserts a dimension meta at a given index in the collection</summary>
    ''' <param name="iIndex">the collection index</param>
    ''' <param name="iValue">the object to be inserted</param>
    Public Overloads Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbValue)
        ' Also typed as QDbValue. The three-argument call resolves to the base Insert with
        ' duplicates disallowed.
        Me.Insert(iIndex, iValue, False)
    End Sub

    ''' <summary>invoked to set the value of a dimension meta for a given index in the collection</summary>
    ''' <param name="iIndex">the index specifying a particular dimension meta to modify</param>
    ''' <returns>The dimension meta object of given index</returns>
    Default Public Shadows Property Item(ByVal iIndex As Int32) As QDbDimensionMeta
        Get
            ' Throws InvalidCastException if the entry at this index is not a
            ' QDbDimensionMeta.
            Return CType(MyBase.Item(iIndex), QDbDimensionMeta)
        End Get
        Set(ByVal Value As QDbDimensionMeta)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    ''' <summary>invoked to set the value of a dimension meta for a given index in the collection</summary>
    ''' <param name="iKey">the index specifying a particular dimension meta to modify</param>
    ''' <returns>The dimension meta object of given index</returns>
    Default Public Shadows Property Item(ByVal iKey As String) As QDbDimensionMeta
        Get
            Return CType(MyBase.Item(iKey), QDbDimensionMeta)
        End Get
        Set(ByVal Value As QDbDimensionMeta)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    ''' <summary>returns or sets the index of a dimension meta within the collection</summary>
    ''' <param name="iValue">dimension meta to be searched for</param>
    ''' <returns>index of the value within the collection</returns>
    Public Overloads Property IndexOf(ByVal iValue As QDbDimensionMeta) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            ' The setter passes the new index straight to the base.
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

End Class
#End Region

Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcInfoObject"
''' <summary>
''' Entry class for info objects. 
''' </summary>
Friend Class QDcInfoObject : Inherits QDcCollectionBase
    ' ===================
    ' === Constructor ===
    ' ===================

    ''' <summary>Constructor</summary>
    ''' <param name="iDebugId">debug id</param>
    Public Sub New(ByVal iDebugId As String)
        ' Neither constructor sets display or element flags, so both stay at the base
        ' defaults.
        MyBase.New(iDebugId)                                                             ' let the base constructor do his work
    End Sub

    ''' <summary>Constructor</summary>
    ''' <param name="iCollectionParent">collection parent</param>
    ''' <param name="iDebugId">debug id</param>
    Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
        MyBase.New(iCollectionParent, iDebugId)                                          ' let the base constructor do his work
    End Sub

#Region "IList Members"

    ''' <summary>adds an infoobject meta data to a collection of infoobjects </summary>
    ''' <param name="iValue">infoobject to be added to collection</param>
    ''' <param name="iWithDuplicates">duplicate infoobjects allowed</param>
    Public Function Add(ByVal iValue As QDbInfoObject, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        ' iWithDuplicates defaults to False, which passes the no-duplicates rule on to the
        ' base.
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    ''' <summary>removes an info object from the collection of info objects</summary>
    ''' <param name="iValue">infoobject to be removed</param>
    Public Shadows Sub Remove(ByVal iValue As QDbInfoObject)
        ' Shadows hides every base Remove overload, so through this type only an info object
        ' can be removed.
        MyBase.Remove(iValue)
    End Sub

    ''' <summary>based on query infoobjects value object, the method responds to whether that infoobject exists.</summary>
    ''' <param name="iValue">infoobject to be checked for existence</param>
    ''' <returns>True if infoobject exists. False otherwise</returns>
    Public Overloads Function Contains(ByVal iValue As QDbInfoObject) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    ''' <summary>inserts an element into the query's collection at a specified offset index</summary>
    ''' <param name="iIndex">offset index where the infoobject is to be inserted</param>
    ''' <param name="iValue">value of the query element to be inserted into the collection.</param>
    Public Overloads Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbInfoObject)
        ' No three-argument Insert is declared here, so this reaches the base with duplicates
        ' disallowed.
        Me.Insert(iIndex, iValue, False)
    End Sub

    ''' <summary>invoked to set the value of an infoobject for a given index in the collection</summary>
    ''' <param name="iIndex">the index specifying a particular infoobject to modify</param>
    ''' <returns>The infoobject of given index</returns>
    Default Public Shadows Property Item(ByVal iIndex As Int32) As QDbInfoObject
        Get
            ' Throws InvalidCastException if the entry at this index is not a QDbInfoObject.
            Return CType(MyBase.Item(iIndex), QDbInfoObject)
        End Get
        Set(ByVal Value As QDbInfoObject)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    ''' <summary>invoked to set the value of an infoobject for a given index in the collection</summary>
    ''' <param name="iKey">the index specifying a particular infoobject to modify</param>
    ''' <returns>The infoobject of given index</returns>
    Default Public Shadows Property Item(ByVal iKey As String) As QDbInfoObject
        Get
            Return CType(MyBase.Item(iKey), QDbInfoObject)
        End Get
        Set(ByVal Value As QDbInfoObject)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    ''' <summary>returns or sets the index of an infoobject within the collection</summary>
    ''' <param name="iValue">infoobject to be searched for</param>
    ''' <returns>Index of value in the collection</returns>
    Public Overloads Property IndexOf(ByVal iValue As QDbInfoObject) As Integer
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

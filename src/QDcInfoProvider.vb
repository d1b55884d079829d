Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcInfoProvider"

''' <summary>
''' Mantains a collection of info provider entries.
''' </summary>
Friend Class QDcInfoProvider : Inherits QDcCollectionBase
#Region "Entry Functions"

	''' <summary>Constructor</summary>
	''' <param name="iDebugId">debug id</param>
	Public Sub New(ByVal iDebugId As String)
		' Only a debug id is taken, so info provider lists get no collection parent here.
		MyBase.New(iDebugId)											 ' let the base constructor do his work
	End Sub											                 ' New

#Region "IList Members"
       ''' <summary>Adds an info provider to the collection</summary>
       ''' <param name="iValue">Infoprovider to be added</param>
       Public Overloads Function Add(ByVal iValue As QDbInfoProvider) As Integer
           ' Only the one-argument Add is declared, so this call resolves to the base
           ' two-argument Add with duplicates disallowed.
           Return Me.Add(iValue, False)
       End Function 'Add

       ''' <summary>Removes an info provider from the collection</summary>
       ''' <param name="iValue">Infoprovider to be removed</param>
       Public Overloads Sub Remove(ByVal iValue As QDbInfoProvider)
           ' Declared with Overloads rather than Shadows, so the base Remove, Contains and Item
           ' overloads stay callable on this type.
           MyBase.Remove(iValue)
       End Sub 'Remove

       ''' <summary>Determines whether the specified info provider is in the collection</summary>
       ''' <param name="iValue">Info provider to be checked for existence</param>
       ''' <returns>true if infoprovider exists in the collection. False otherwise</returns>
       Public Overloads Function Contains(ByVal iValue As QDbInfoProvider) As Boolean
           Return MyBase.Contains(iValue)
       End Function 'Contains

       ''' <summary>inserts an element into the query's collection at a specified offset index</summary>
       ''' <param name="iIndex">offset index where the info provider is to be inserted</param>
       ''' <param name="iValue">value of the query element to be inserted into the collection.</param>
       Public Overloads Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbInfoProvider)
           ' Resolves to the base three-argument Insert with duplicates disallowed.
           Me.Insert(iIndex, iValue, False)
       End Sub

       ''' <summary>invoked to set the value of an info provider for a given index in the collection</summary>
       ''' <param name="iIndex">the index specifying a particular info provider to modify</param>
       ''' <returns>The info provider of given index</returns>
       Default Public Overloads Property Item(ByVal iIndex As Int32) As QDbInfoProvider
           Get
               ' Throws InvalidCastException if the entry at this index is not a QDbInfoProvider.
               Return CType(MyBase.Item(iIndex), QDbInfoProvider)
           End Get
           Set(ByVal Value As QDbInfoProvider)
               MyBase.Item(iIndex) = Value
           End Set
       End Property

       ''' <summary>invoked to set the value of an info provider for a given index in the collection</summary>
       ''' <param name="iKey">the index specifying a particular info provider to modify</param>
       ''' <returns>The info provider of given index</returns>
       Default Public Overloads Property Item(ByVal iKey As String) As QDbInfoProvider
           Get
               Return CType(MyBase.Item(iKey), QDbInfoProvider)
           End Get
           Set(ByVal Value As QDbInfoProvider)
               MyBase.Item(iKey) = Value
           End Set
       End Property


       ''' <summary>returns or sets the index of an info provider within the collection</summary>
       ''' <param name="iValue">query element to be searched</param>
       ''' <returns>Index of value in the collection</returns>
       Public Overloads Property IndexOf(ByVal iValue As QDbInfoProvider) As Integer
           Get
               Return MyBase.IndexOf(iValue)
           End Get
           Set(ByVal Value As Integer)
               ' The setter passes the new index straight to the base.
               MyBase.IndexOf(iValue) = Value
           End Set
       End Property
#End Region

#End Region

End Class
#End Region

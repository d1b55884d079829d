Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcCommand"

''' <summary>
''' Entry List for QDbCommand entries. 
''' </summary>
Friend Class QDcCommand : Inherits QDcCollectionBase
	''' <summary>
	''' Only a debug id is taken, so a command collection gets no collection parent from this
	''' class.
	''' </summary>
	Public Sub New(ByVal iDebugId As String)
		MyBase.New(iDebugId)
	End Sub

#Region "IList Members"
	''' <summary>Adds a command to a command collection</summary>
	''' <param name="iValue">the command to be added</param>
	''' <param name="iWithDuplicates">accept duplicate keys</param>
	''' <returns>Index of value in the collection</returns>
	Public Function Add(ByVal iValue As QDbCommandBase, Optional ByVal iWithDuplicates As Boolean = False) As Integer
		' Declared without Overloads, so it hides every base Add overload for callers holding
		' a QDcCommand. With the default False, the no-duplicates rule of the base applies.
		Return MyBase.Add(iValue, iWithDuplicates)
	End Function

	''' <summary>removes an IDbCommand object from a command collection</summary>
	''' <param name="iValue">the command to be removed</param>
	Public Shadows Sub Remove(ByVal iValue As QDbCommandBase)
		MyBase.Remove(iValue)
	End Sub

	''' <summary>takes an IDbCommand object and tells you whether it is a part of a command collection or not</summary>
	''' <param name="iValue">command to check for existence in the command collection</param>
	''' <returns>True if the command exists in the collection. False otherwise</returns>
	Public Function Contains(ByVal iValue As QDbCommandBase) As Boolean
		' Also declared without Overloads, so a key lookup by string is not callable through a
		' QDcCommand reference.
		Return MyBase.Contains(iValue)
	End Function

	''' <summary>inserts an IDbCommand object into the command collection at a prespecified collection index</summary>
	''' <param name="iIndex">the index where the command to be inserted</param>
	''' <param name="iValue">the command to be inserted</param>
	Public Overloads Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbCommandBase)
		' No three-argument Insert is declared here, so this reaches the base overload with
		' duplicate keys disallowed.
		Me.Insert(iIndex, iValue, False)
	End Sub

	''' <summary>invoked to set the value of a command for a given index in the collection</summary>
	''' <param name="iIndex">the index specifying a particular command to modify</param>
	''' <returns>The command of given index</returns>
	Default Public Shadows Property Item(ByVal iIndex As Int32) As QDbCommandBase
		Get
			' Throws InvalidCastException if the entry at this index is not a QDbCommandBase.
			Return CType(MyBase.Item(iIndex), QDbCommandBase)
		End Get
		Set(ByVal Value As QDbCommandBase)
			MyBase.Item(iIndex) = Value
		End Set
	End Property

	''' <summary>invoked to set the value of a command for a given index in the collection</summary>
	''' <param name="iKey">the index specifying a particular command to modify</param>
	''' <returns>The command of given index</returns>
	Default Public Shadows Property Item(ByVal iKey As String) As QDbCommandBase
		Get
			Return CType(MyBase.Item(iKey), QDbCommandBase)
		End Get
		Set(ByVal Value As QDbCommandBase)
			MyBase.Item(iKey) = Value
		End Set
	End Property

	''' <summary>returns or sets the index of the command in the list of commands</summary>
	''' <param name="iValue">the command to be searched for in the list of commands</param>
	''' <returns>index of the the command being searched for in the list of commands</returns>
	Public Overloads Property IndexOf(ByVal iValue As QDbCommandBase) As Integer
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

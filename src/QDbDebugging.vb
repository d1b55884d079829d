' Provides two writers for the same protocol interface, which records test and debug output.
' QDbProtocolNode builds a tree: each line becomes a child of the current node, and Indent and
' Unindent move the current position down into the last written line and back up.
' QDbProtocolWriter produces two outputs at once: an indented plain-text log held in the writer
' itself, and an XML record in a separate buffer. The XML nests TestClass, TestArea and TestMethod
' elements as those entry types arrive. The writer also tracks whether any Failed entry was
' written, in scopes opened and closed with PushErrorState and PopErrorState.
Imports System.IO
Imports System.Xml

#If TRUE Then
''' <summary>
''' A tree node that is also a protocol sink: lines written through it become descendants of this
''' node, so the whole protocol can hang under it in a tree.
''' </summary>
Class QDbProtocolNode
    Inherits Syncfusion.Windows.Forms.Tools.TreeNodeAdv
    Implements IQDProtocolOutput

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iText As String)
        MyBase.New(iText)
    End Sub
    ''' <summary>
    ''' Depth below this node; Unindent stops at zero, so the current position never moves above
    ''' this node.
    ''' </summary>
    Private mIndentLevel As Integer
    ''' <summary>
    ''' Where the next line is added; starts at this node itself.
    ''' </summary>
    Private mCurrentNode As QDbProtocolNode = Me

    ''' <summary>
    ''' Example: WriteLine("A") followed by Indent makes A the current node, so a following
    ''' WriteLine("B") becomes A's child, and Unindent returns to this node.
    ''' </summary>
    Public Sub Indent() Implements IQDProtocolOutput.Indent
        Dim lNewNode As New QDbProtocolNode
        ' Enters the node written last at this level. With no child yet, an empty node is
        ' added and entered, so that the matching Unindent comes back to this level.
        If DirectCast(mCurrentNode.Nodes, System.Collections.ArrayList).Count = 0 Then mCurrentNode.Nodes.Add(lNewNode)
        mCurrentNode = mCurrentNode.Nodes(DirectCast(mCurrentNode.Nodes, System.Collections.ArrayList).Count - 1)
        mIndentLevel += 1
    End Sub
    Public Sub Unindent() Implements IQDProtocolOutput.Unindent
        If mIndentLevel > 0 Then
            mIndentLevel -= 1
            ' Moves back up one level, to the node that the matching Indent descended from.
            mCurrentNode = CType(mCurrentNode.Parent, QDbProtocolNode)
        End If
    End Sub
    Public ReadOnly Property IndentLevel() As Integer Implements IQDProtocolOutput.IndentLevel
        Get
            Return mIndentLevel
        End Get
    End Property
    Public Sub WriteLine(ByVal iMessage As String) Implements IQDProtocolOutput.WriteLine
        Dim lNewProtocolNode As New QDbProtocolNode(iMessage)
        mCurrentNode.Nodes.Add(lNewProtocolNode)
    End Sub
    Public Sub WriteLine(ByVal iFormat As String, ByVal ParamArray iArguments() As Object) Implements IQDProtocolOutput.WriteLine
        WriteLine(String.Format(iFormat, iArguments))
    End Sub
    ''' <summary>
    ''' The entry type plays no part here: the arguments are concatenated into one line, e.g. ("x",
    ''' 3) gives "x3".
    ''' </summary>
    Public Sub WriteLine(ByVal iEntryType As com.sap.bi.et.QueryDesigner.QDeProtocolEntryType, ByVal ParamArray iArguments() As Object) Implements com.sap.bi.et.QueryDesigner.IQDProtocolOutput.WriteLine
        WriteLine(String.Concat(iArguments))
    End Sub
    Public Sub WriteLine(ByVal iEntryType As com.sap.bi.et.QueryDesigner.QDeProtocolEntryType, ByVal iFormat As String, ByVal ParamArray iArguments() As Object) Implements com.sap.bi.et.QueryDesigner.IQDProtocolOutput.WriteLine
        ' The entry type is ignored, and formatting is left to the format overload.
        WriteLine(iFormat, iArguments)
    End Sub
    ''' <summary>
    ''' Always reports True because the tree itself is the hierarchy; the setter ignores its value.
    ''' </summary>
    Private Property IsHierarchy() As Boolean Implements IQDProtocolOutput.IsHierarchy
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            ' cannot deactivate hierarchy.
        End Set
    End Property
    Private mIsDetail As Boolean
    Public Property IsDetail() As Boolean Implements IQDProtocolOutput.IsDetail
        Get
            Return mIsDetail
        End Get
        Set(ByVal value As Boolean)
            mIsDetail = value
        End Set
    End Property
    Private mModelObject As IQDDebugSupport
    Public Property ModelObject() As IQDDebugSupport
        Get
            Return mModelObject
        End Get
        Set(ByVal value As IQDDebugSupport)
            mModelObject = value
        End Set
    End Property

End Class

#End If

''' <summary>
''' Writes the plain-text protocol to itself (the inherited StringWriter, read with ToString) and
''' the XML protocol to mBaseWriter, read with ToXml.
''' </summary>
Public Class QDbProtocolWriter
    Inherits StringWriter
    Implements IQDProtocolOutput

    Public Shared QDcDebugSeparator As String = Chr(160) & Chr(160)

    ''' <summary>
    ''' Holds the saved ContainsFailed flags of outer scopes, one for each PushErrorState not yet
    ''' matched by a PopErrorState.
    ''' </summary>
    Private mErrorState As New Stack
    ''' <summary>
    ''' True once a Failed entry has been written in the current scope; PushErrorState resets it.
    ''' </summary>
    Private mContainsFailed As Boolean = False
    Private mIsHierarchy As Boolean
    Private mIsDetail As Boolean
    Private mIndentLevel As Integer

    ''' <summary>
    ''' Receives only the XML and is kept apart from the text log, so ToXml and ToString return
    ''' separate documents.
    ''' </summary>
    Private mBaseWriter As New StringWriter
    Private mXmlWriter As New XmlTextWriter(mBaseWriter)

    Public Sub New()
        mXmlWriter.Formatting = Formatting.Indented
    End Sub
    Public Function ToXml() As String
        ' The buffered elements are wrapped in a single Protocol root with a declaration in front,
        ' because the XML writer never writes that root itself.
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" + "<Protocol>" + mBaseWriter.ToString() + "</Protocol>"
    End Function
    Public ReadOnly Property ContainsFailed() As Boolean
        Get
            Return mContainsFailed
        End Get
    End Property
    Public Property IsHierarchy() As Boolean Implements IQDProtocolOutput.IsHierarchy
        Get
            Return mIsHierarchy
        End Get
        Set(ByVal value As Boolean)
            mIsHierarchy = value
        End Set
    End Property
    Public Property IsDetail() As Boolean Implements IQDProtocolOutput.IsDetail
        Get
            Return mIsDetail
        End Get
        Set(ByVal value As Boolean)
            mIsDetail = value
        End Set
    End Property
    Public Sub Indent() Implements IQDProtocolOutput.Indent
        mIndentLevel += 1
    End Sub

    Public Sub Unindent() Implements IQDProtocolOutput.Unindent
        If mIndentLevel > 0 Then
            mIndentLevel -= 1
        End If
    End Sub

    Public ReadOnly Property IndentLevel() As Integer Implements IQDProtocolOutput.IndentLevel
        Get
            Return mIndentLevel
        End Get
    End Property
    ''' <summary>
    ''' Builds the prefix for WriteLine(String). With IsHierarchy on, it writes one "  |" per indent
    ''' level and then "- ", e.g. level 2 gives "  |  |- " and level 0 gives "- ". With IsHierarchy
    ''' off it returns an empty string, so the indent level has no effect.
    ''' </summary>
    Private Function GetPreString() As String
        Dim lPreString As String = ""
        If mIsHierarchy Then
            For i As Integer = 1 To mIndentLevel
                lPreString = lPreString + "  |"
            Next
            lPreString = lPreString + "- "
        End If
        Return lPreString
    End Function
    ''' <summary>
    ''' Opens a nested error scope: the outer flag is saved and cleared, so the scope reports only
    ''' its own failures. Returns the outer flag as it stood before.
    ''' </summary>
    Public Function PushErrorState() As Boolean
        mXmlWriter.Formatting = Formatting.Indented
        mErrorState.Push(mContainsFailed)
        Dim lHadFailed As Boolean = mContainsFailed
        mContainsFailed = False
        Return lHadFailed
    End Function

    ''' <summary>
    ''' Closes the scope opened by the matching PushErrorState; without one, Stack.Pop throws.
    ''' Returns whether this scope saw a Failed entry and merges that into the restored outer flag.
    ''' E.g. outer False with a failure inside returns True and leaves True; outer True with no
    ''' failure inside returns False but leaves True.
    ''' </summary>
    Public Function PopErrorState() As Boolean
        Dim lHasFailed As Boolean = mContainsFailed
        mContainsFailed = CType(mErrorState.Pop(), Boolean) Or mContainsFailed
        Return lHasFailed
    End Function
    ''' <summary>
    ''' Pads the entry-type label left-aligned to 14 characters, e.g. "Failed:" (7 characters) gets
    ''' 7 trailing spaces, so the messages line up.
    ''' </summary>
    Private Const lcFormat As String = "{0,-14}"

    Private Function ArgsToString(ByVal ParamArray iArguments() As Object) As String
        Dim lStringWriter As New StringWriter
        lStringWriter.Write(String.Concat(iArguments))
        Return lStringWriter.ToString
    End Function
    Private Function ArgsToString(ByVal iFormat As String, ByVal ParamArray iArguments() As Object) As String
        Dim lStringWriter As New StringWriter
        lStringWriter.Write(iFormat, iArguments)
        Return lStringWriter.ToString
    End Function

    ''' <summary>
    ''' Records which XML elements are still open, so each entry can first close those at its own
    ''' level or deeper.
    ''' </summary>
    Private mTestMethodOpen, mTestAreaOpen, mTestClassOpen As Boolean ' needed for xml

    ''' <summary>
    ''' Writes the text banner and padded label for an entry without ending the line, then updates
    ''' the XML nesting; the caller writes the message onto the same line afterwards.
    ''' </summary>
    Private Sub WriteEntryType(ByVal iEntryType As QDeProtocolEntryType, Optional ByVal iValue As String = Nothing)

        Select Case iEntryType
            Case QDeProtocolEntryType.TestClass
                MyBase.WriteLine()
                MyBase.WriteLine()
                MyBase.WriteLine("*".PadRight(60, "*"c))
            Case QDeProtocolEntryType.TestArea
                MyBase.WriteLine()
                MyBase.WriteLine("=".PadRight(60, "="c))
            Case QDeProtocolEntryType.TestMethod
                MyBase.WriteLine("-".PadRight(60, "-"c))
            Case QDeProtocolEntryType.TestSummary
                MyBase.WriteLine("-".PadRight(60, "-"c))
                MyBase.WriteLine()
        End Select
        MyBase.Write(lcFormat, iEntryType.ToString() + ":")
        If iEntryType = QDeProtocolEntryType.Failed Then
            mContainsFailed = True
        End If
        ' The XML keeps a TestClass > TestArea > TestMethod nesting: a new element first closes
        ' any open element at its own level or below. E.g. TestArea closes an open TestMethod and
        ' TestArea but leaves the TestClass open.
        Select Case iEntryType
            Case QDeProtocolEntryType.TestClass
                If mTestMethodOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestMethodOpen = False
                End If
                If mTestAreaOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestAreaOpen = False
                End If
                If mTestClassOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestClassOpen = False
                End If
                mXmlWriter.WriteStartElement("TestClass")
                If iValue IsNot Nothing Then
                    mXmlWriter.WriteString(iValue)
                End If
                mTestClassOpen = True
            ' A summary ends the class: the method and area are closed, the summary element is
            ' written inside the class, and then the class element itself is closed.
            Case QDeProtocolEntryType.TestSummary
                If mTestMethodOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestMethodOpen = False
                End If
                If mTestAreaOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestAreaOpen = False
                End If
                If iValue IsNot Nothing Then
                    mXmlWriter.WriteElementString(iEntryType.ToString(), iValue)
                End If
                mXmlWriter.WriteEndElement()
                mTestClassOpen = False
            Case QDeProtocolEntryType.TestArea
                If mTestMethodOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestMethodOpen = False
                End If
                If mTestAreaOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestAreaOpen = False
                End If
                mXmlWriter.WriteStartElement("TestArea")
                If iValue IsNot Nothing Then
                    mXmlWriter.WriteString(iValue)
                End If
                mTestAreaOpen = True
            Case QDeProtocolEntryType.TestMethod
                If mTestMethodOpen Then
                    mXmlWriter.WriteEndElement()
                    mTestMethodOpen = False
                End If
                mXmlWriter.WriteStartElement("TestMethod")
                If iValue IsNot Nothing Then
                    mXmlWriter.WriteString(iValue)
                End If
                mTestMethodOpen = True
            ' Other entry types become leaf elements, named after the type, inside whatever
            ' element is open; without a value nothing goes to the XML.
            Case Else
                If iValue IsNot Nothing Then
                    mXmlWriter.WriteElementString(iEntryType.ToString(), iValue)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The same text goes to both outputs: as element content in the XML, and after the padded
    ''' label in the text log. E.g. Failed with ("x", 1) gives the line "Failed:       x1".
    ''' </summary>
    Public Overloads Sub WriteLine(ByVal iEntryType As QDeProtocolEntryType, ByVal ParamArray iArguments() As Object) Implements IQDProtocolOutput.WriteLine
        WriteEntryType(iEntryType, ArgsToString(iArguments))
        MyBase.WriteLine(String.Concat(iArguments))
    End Sub
    Public Overloads Sub WriteLine(ByVal iEntryType As QDeProtocolEntryType, ByVal iFormat As String, ByVal ParamArray iArguments() As Object) Implements IQDProtocolOutput.WriteLine
        WriteEntryType(iEntryType, ArgsToString(iFormat, iArguments))
        MyBase.WriteLine(iFormat, iArguments)
    End Sub
    ''' <summary>
    ''' Only plain messages get the hierarchy prefix; entry-typed lines start with their label
    ''' instead.
    ''' </summary>
    Public Overloads Sub WriteLine(ByVal iMessageString As String) Implements IQDProtocolOutput.WriteLine
        Dim lPreString As String = GetPreString()
        Dim lFullMessageString As String = lPreString + iMessageString
        MyBase.WriteLine(lFullMessageString)
    End Sub
    ''' <summary>
    ''' Formats the line without the hierarchy prefix and writes nothing to the XML.
    ''' </summary>
    Public Overloads Sub WriteLine(ByVal iFormat As String, ByVal ParamArray iArguments() As Object) Implements IQDProtocolOutput.WriteLine
        MyBase.WriteLine(iFormat, iArguments)
    End Sub
    Public Sub WriteException(ByVal e As Exception)
        ' Goes through the Failed path, so it also sets ContainsFailed and adds a Failed element
        ' with text such as "System.IO.IOException: message".
        WriteLine(QDeProtocolEntryType.Failed, New Object() {e.GetType().ToString() & ": " + e.Message})
    End Sub
End Class

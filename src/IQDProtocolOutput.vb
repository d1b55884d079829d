''' <summary>
''' Where debug protocols are written to: lines, indented by level.
''' </summary>
Friend Interface IQDProtocolOutput

    Sub Indent()
    Sub Unindent()
    ReadOnly Property IndentLevel() As Integer
    Property IsDetail() As Boolean
    Property IsHierarchy() As Boolean
    Sub WriteLine(ByVal iMessage As String)
    Sub WriteLine(ByVal iFormat As String, ByVal ParamArray iArguments() As Object)
    Sub WriteLine(ByVal iEntryType As QDeProtocolEntryType, ByVal ParamArray iArguments() As Object)
    Sub WriteLine(ByVal iEntryType As QDeProtocolEntryType, ByVal iFormat As String, ByVal ParamArray iArguments() As Object)

End Interface

''' <summary>
''' Debug output of an object: a short text, a protocol and a protocol tree.
''' </summary>
Friend Interface IQDDebugSupport

    ReadOnly Property _Debug() As String
    Sub DebugOutput()
    Sub DebugOutputToFile()
    Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
    Sub DebugTree()
    Sub DebugTreeNode(ByVal iParent As QDbProtocolNode)

End Interface

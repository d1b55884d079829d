Option Explicit On 

Imports System
Imports System.Collections

''' <summary>
'''   Buffer for commands undo and redo
''' </summary>
Partial Friend Class QDbUndoRedoBuffer
  Public  CommandContext As QDbCommandContext
  
  Public  SerializedContent As Hashtable

  Public  RootElement As QDbElement
  
  ''' <param name="iRootElement">root element</param>
  Public Sub New(ByVal iRootElement As QDbElement)
    ' Only the root element is set here; CommandContext and SerializedContent stay Nothing until
    ' assigned.
    RootElement = iRootElement
  End Sub
End Class

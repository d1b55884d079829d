Option Explicit On 

Imports System
Imports System.Collections

''' <summary>
'''   Buffer for commands undo and redo
''' </summary>
Partial Friend Class QDbUndoRedoBuffer
  ''' <summary>The element whose state the buffer holds; Undo and Redo run on it.</summary>
  Public  RootElement As QDbElement

  Public  CommandContext As QDbCommandContext
  
  Public  SerializedContent As Hashtable
  
  ''' <param name="iRootElement">root element</param>
  Public Sub New(ByVal iRootElement As QDbElement)
    ' Only the root element is set here; CommandContext and SerializedContent stay Nothing until
    ' assigned.
    RootElement = iRootElement
  End Sub
End Class

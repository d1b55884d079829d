' Pools hierarchy selector objects from the imported selector library, creating each new one with
' its parameterless constructor.
Option Strict Off
Option Explicit On 
Imports System.Windows.Forms
Imports com.sap.bi.et.selector.BExSelectorDialog

Friend Class QDbPoolSelectHier
    Inherits QDbPoolBase
    Private mApplicationData As QDbApplicationData

    Protected Overrides Function Create() As Object
        Return New SelUIHierarchySelector
    End Function

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
    End Sub

    Public Overloads Sub Add(ByVal iItem As SelUIHierarchySelector)
        MyBase.Add(iItem)
    End Sub

    ''' <summary>
    ''' A queued selector comes back in whatever state it was in when Add received it; nothing is
    ''' reset here.
    ''' </summary>
    Public Overloads Function [Get]() As SelUIHierarchySelector
        Return CType(MyBase.[Get](), SelUIHierarchySelector)
    End Function

End Class

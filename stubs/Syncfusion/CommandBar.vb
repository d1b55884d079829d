' Stands in for the outside library's command bar: the strip that shows one bar of a bar
' manager on the form, built on MenuStrip.
Namespace Syncfusion.Windows.Forms.Tools

    Public Class CommandBar
        Inherits MenuStrip

        Friend Manager As Syncfusion.Windows.Forms.Tools.XPMenus.BarManager
        Public OccupyFullRow As Boolean
        Public RowIndex As Integer
        Public RowOffset As Integer
        Public DisableFloating As Boolean
        Public HideDropDownButton As Boolean
        Public HideChevron As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Setting Nothing gives the strip back to its manager, which keeps it on the form.</summary>
        Public Shadows Property Parent() As Control
            Get
                Return MyBase.Parent
            End Get
            Set(ByVal Value As Control)
                If Value Is Nothing AndAlso Manager IsNot Nothing Then
                    Manager.HostControl(Me)
                Else
                    MyBase.Parent = Value
                End If
            End Set
        End Property

        ''' <summary>Fits the strip's width to its visible items (the length asked for is not a limit here).</summary>
        Public Sub CalcCommandBarMaxLength(ByVal iMaxLength As Integer)
            Dim lWidth As Integer = Padding.Horizontal
            For Each lItem As ToolStripItem In Items
                If lItem.Visible Then lWidth += lItem.Width + lItem.Margin.Horizontal
            Next
            If GripStyle = ToolStripGripStyle.Visible Then lWidth += GripRectangle.Width + GripMargin.Horizontal
            AutoSize = False
            Width = lWidth
        End Sub
    End Class

End Namespace

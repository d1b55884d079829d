' Stands in for the maker's tree control (BExTreeAdv), the base of the program's trees: the
' tree view of the control library, used as it is.
Imports Syncfusion.Windows.Forms.Tools

Namespace com.sap.bi.et

    ''' <summary>The maker's tree: QDiTree builds its selection and click handling on it.</summary>
    Public Class BExTreeAdv
        Inherits TreeViewAdv
    End Class

End Namespace

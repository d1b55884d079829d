' Stands in for the outside WinForms controls library (temporary skeleton).
Namespace Syncfusion.Collections
    Public Class ArrayListExt
        Inherits ArrayList
    End Class
End Namespace
Namespace Syncfusion.ComponentModel
    Public Class ByteStreamTypeConverter
        Inherits System.ComponentModel.TypeConverter
    End Class
    Public Class SyncfusionPropertyChangedEventArgs
        Inherits System.ComponentModel.PropertyChangedEventArgs
        Public Sub New(ByVal iName As String)
            MyBase.New(iName)
        End Sub
    End Class
    Public Enum PropertyChangeEffect
        PropertyNotification = 0
    End Enum
End Namespace
Namespace Syncfusion.Drawing
    Public Class BrushInfo
        Public BackColor As Color
        Public Sub New()
        End Sub
        Public Sub New(ByVal iColor As Color)
            BackColor = iColor
        End Sub
    End Class
    Public Enum GradientStyle
        Horizontal = 1
        Vertical = 2
        BackwardDiagonal = 3
    End Enum
    Public Class DrawingUtils
    End Class
End Namespace
Namespace Syncfusion.Windows.Forms
    Public Class ButtonAdv
        Inherits Button
    End Class
    Public Enum ButtonAppearance
        Office2007 = 4
        Metro = 5
    End Enum
    Public Enum ButtonAdvBorderStyle
        Bump = 9
    End Enum
    Public Enum VisualStyle
        [Default] = 0
        Office2003 = 1
    End Enum
    Public Class CancelMouseEventArgs
        Inherits System.ComponentModel.CancelEventArgs
    End Class
    Public Class ToolTipAdv
        Inherits System.ComponentModel.Component
    End Class
    Public Enum PopupCloseType
        Deactivated = 0
    End Enum
End Namespace
Namespace Syncfusion.Windows.Forms.Edit
    Public Class EditControl
        Inherits UserControl
    End Class
End Namespace
Namespace Syncfusion.Windows.Forms.Grid
    Public Class GridControl
        Inherits UserControl
    End Class
    Public Class GridStyleInfo
    End Class
    Public Class GridBaseStyle
    End Class
    Public Class GridBorder
    End Class
    Public Enum GridBorderStyle
        None = 0
        Solid = 1
    End Enum
    Public Enum GridCellActivateAction
        None = 0
    End Enum
    Public Class GridCellClickEventArgs
        Inherits EventArgs
    End Class
    Public Class GridCellCursorEventArgs
        Inherits EventArgs
    End Class
    Public Class GridCellHitTestEventArgs
        Inherits EventArgs
    End Class
    Public Class GridColWidth
    End Class
    Public Enum GridControllerOptions
        None = 0
    End Enum
    Public Class GridCurrentCellActivatingEventArgs
        Inherits EventArgs
    End Class
    Public Class GridCurrentCellControlKeyMessageEventArgs
        Inherits EventArgs
    End Class
    Public Class GridCutPasteEventArgs
        Inherits EventArgs
    End Class
    Public Class GridDrawCellDisplayTextEventArgs
        Inherits EventArgs
    End Class
    Public Class GridDrawCellEventArgs
        Inherits EventArgs
    End Class
    Public Class GridDrawCurrentCellBorderEventArgs
        Inherits EventArgs
    End Class
    Public Enum GridHorizontalAlignment
        Left = 0
    End Enum
    Public Enum GridVerticalAlignment
        Middle = 1
    End Enum
    Public Enum GridImageSizeMode
        Outset = 0
    End Enum
    Public Class GridRangeInfo
    End Class
    Public Class GridRangeInfoList
    End Class
    Public Enum GridResizeCellsBehavior
        None = 0
    End Enum
    Public Class GridSelectionChangedEventArgs
        Inherits EventArgs
    End Class
    Public Class GridSelectionChangingEventArgs
        Inherits EventArgs
    End Class
    Public Enum GridSelectionFlags
        None = 0
    End Enum
    Public Enum GridSelectionReason
        MouseDown = 0
        MouseMove = 1
    End Enum
    Public Enum GridSetCurrentCellOptions
        BeginEndUpdate = 0
    End Enum
    Public Class GridStyleInfoStore
    End Class
End Namespace
Namespace Syncfusion.Windows.Forms.Tools
    Public Class ComboDropDown
        Inherits UserControl
    End Class
    Public Class GradientPanel
        Inherits Panel
    End Class
    Public Enum HorzFlowAlign
        Left = 0
        Right = 1
    End Enum
    Public Class StatusBarAdv
        Inherits Panel
    End Class
    Public Class StatusBarAdvPanel
        Inherits Label
    End Class
    Public Class WizardContainer
        Inherits Panel
    End Class
    Public Class WizardPage
        Inherits Panel
    End Class
    Public Class WizardPageSelectEventArgs
        Inherits EventArgs
    End Class
    Public Class XPTaskBar
        Inherits Panel
    End Class
    Public Class XPTaskBarBox
        Inherits Panel
    End Class
    Public Class XPTaskBarItem
        Inherits System.ComponentModel.Component
    End Class
    Public Class XPTaskBarItemClickArgs
        Inherits EventArgs
    End Class
    Public Class XPTaskBarItemsCollection
        Inherits CollectionBase
    End Class
    Public Class XPTaskPage
        Inherits Panel
    End Class
    Public Class XPTaskPane
        Inherits Panel
    End Class
End Namespace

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

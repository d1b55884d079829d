' Task bar item that can be bound to a command and mirrors that command's icon, text and
' visible-and-enabled state whenever the command raises CommandChanged. Its own Visible flag
' raises a Syncfusion property-change notification named "Visible", which the containing box uses
' to refilter its displayed items. The attached type converter lets the designer serialize
' instances through the five-argument constructor.
Option Strict On
Option Explicit On
Imports com.sap.bi.et.common.appl
Imports Syncfusion.ComponentModel
Imports Syncfusion.Windows.Forms.Tools
Imports System.ComponentModel.Design.Serialization


''' <summary> ''' Implements a menu / task bar item that can be associated with a command.</summary>
<System.ComponentModel.TypeConverter(GetType(QDhTaskBarItemConverter))> _
  Friend Class QDuTaskBarItem
    Inherits Syncfusion.Windows.Forms.Tools.XPTaskBarItem
    Private WithEvents mCommand As QDbCommandBase
    ''' <summary>
    ''' Defaults to False, so items built by the parameterless or four-argument constructor start
    ''' hidden until Visible is set.
    ''' </summary>
    Private mVisible As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal iText As String, _
                   ByVal iForeColor As System.Drawing.Color, _
                   ByVal iImageIndex As Integer, _
                   ByVal iTag As Object)
        ' iText is passed a second time as the base constructor's fifth argument.
        MyBase.New(iText, iForeColor, iImageIndex, iTag, iText)
    End Sub

    ''' <summary>
    ''' This is the constructor that QDhTaskBarItemConverter emits in designer-generated code, which
    ''' is how Visible survives serialization.
    ''' </summary>
    Public Sub New(ByVal iText As String, _
                   ByVal iForeColor As System.Drawing.Color, _
                   ByVal iImageIndex As Integer, _
                   ByVal iTag As Object, _
                   ByVal iVisible As Boolean)
        MyBase.New(iText, iForeColor, iImageIndex, iTag, iText)
        mVisible = iVisible
    End Sub


    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
   Public Property Command() As QDbCommandBase
        Get
            Return mCommand
        End Get
        Set(ByVal Value As QDbCommandBase)
            Log.Trace.Assert(mCommand Is Value = (Value Is Nothing), _
                             QDgGlobal.DisplayClassAndMethod() & "- Changing of commands is not suppported")
            mCommand = Value
            If Not mCommand Is Nothing Then
                mCommand.UpdateVisibleState(True)
            End If
        End Set
    End Property


    <System.ComponentModel.Browsable(False), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
  Public WriteOnly Property CommandDynamic() As QDbCommandBase
        Set(ByVal Value As QDbCommandBase)
            Log.Trace.Assert(mCommand Is Value = (Value Is Nothing), _
                             QDgGlobal.DisplayClassAndMethod() & "- Changing of commands is not suppported")
            mCommand = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs only once a command has been attached through Command or CommandDynamic, and then keeps
    ''' icon, visibility and text in step with that command.
    ''' </summary>
    Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs) Handles mCommand.CommandChanged
        ImageIndex = mCommand.IconId
        Visible = mCommand.Visible And mCommand.Enabled
        Text = mCommand(QDeDescriptionType.TaskBarDescription)
    End Sub

    Public Property Visible() As Boolean
        Get
            Return mVisible
        End Get
        Set(ByVal Value As Boolean)
            ' Notifies only on an actual change and passes the old and new values. The name
            ' "Visible" must stay as it is, because QDuTaskBarBox refilters only on that property
            ' name.
            If mVisible <> Value Then
                Dim lOldValue As Boolean = mVisible
                mVisible = Value
                OnPropertyChanged(New SyncfusionPropertyChangedEventArgs(Syncfusion.ComponentModel.PropertyChangeEffect.PropertyNotification, "Visible", lOldValue, Value))
            End If
        End Set
    End Property

End Class

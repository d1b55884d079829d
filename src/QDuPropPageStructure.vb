' A property page that shows and edits the settings of one or more selected structure model
' objects. InitUI and InitTexts set up control behaviour and localized captions. ToDialog collects
' each selected structure's values into multi-value holders and loads them into the controls
' between BeginInit and EndInit. CanDisplay limits the page to structures. The TabControl override
' hands the page's own tab control to the base class.
Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>Property Page for Structures</summary>
Friend Class QDuPropPageStructure
    Inherits QDuPropPageBase

#Region "Class Methods and Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Local Methods"

    ''' <summary>
    '''   Changes to the dialog (API call!).
    ''' </summary>
    ''' <history>
    '''   18.04.2007  method added
    ''' </history>
    Protected Overrides Sub InitUI()
        ' Base setup runs first. Technical name checking is then enabled, and the variable
        ' visibility group is shown only when the capability flag reports dynamic structure
        ' variables.
        MyBase.InitUI()
        oTextBoxTechnicalName.CheckTechnicalName = True
        oDefaultGroupWithVariable.Visible = QDgCapabilities.IsStructureVariableDynamic
    End Sub

    ''' <summary>
    '''   initializes the texts
    ''' </summary>
    ''' <history>
    '''   05.05.2005	created
    ''' </history>
    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()

        ' Each caption is looked up in the text pool by its key together with a literal English
        ' text.
        oPageGeneral.Text = QDgGlobal.TextPool("300", "General")

        oPageSpecial.Text = QDgGlobal.TextPool("329", "Special")

        oTextBoxDescription.Text = QDgGlobal.TextPool("270", "Description")
        oTextBoxDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text")
        oTextBoxTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name")


        oPageDisplay.Text = QDgGlobal.TextPool("275", "Display")
        oZeroSuppression.Text = QDgGlobal.TextPool("ZUE", "Structure As Group: Apply Suppression Only If All Elements Are 0")
        oDefaultZeroSuppression.Text = QDgGlobal.TextPool("288", "Zero suppression")

        oUID.Text = QDgGlobal.TextPool("439", "UID")

        oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By")


        'This text refers to the "display" tab respectively to its control "oLabelZeroSuppression"
        oLabelZeroSuppression.Text = QDgGlobal.TextPool("609", "If you made a setting for zero row/column suppression in the query properties,") & " " _
                                   & QDgGlobal.TextPool("610", "this setting is not transferred automatically to the structures that you use in the query.") & " " _
                                   & QDgGlobal.TextPool("611", "If you want to suppress rows or columns that contain zeros for this structure,") & " " _
                                   & QDgGlobal.TextPool("612", "select the checkbox below.")

        ' The variable control shows technical names as text; its group caption follows on the
        ' next line.
        oWithVariable.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        oDefaultGroupWithVariable.Text = QDgGlobal.TextPool("620", "Visibilty of Structure Members")

    End Sub

    ''' <summary>
    '''   Initializes the controls on the panel based on the current
    '''   model object data.
    ''' </summary>
    ''' <remarks>Call only for the first time</remarks>
    ''' <history>
    '''   28.07.2005	supports multiselection
    ''' </history>
    Protected Overrides Sub ToDialog()

        Dim bReadonly As Boolean
        Dim oStructure As QDbStructure
        Dim oView As IQDView
        Dim oPropDescription As QDpPropertyMulti = New QDpPropertyMulti
        Dim oPropTechnicalName As QDpPropertyMulti = New QDpPropertyMulti
        Dim oPropVariables As QDpPropertyMulti = New QDpPropertyMulti
        Dim oPropZeroSuppression As QDpPropertyMulti = New QDpPropertyMulti
        Dim oPropUID As QDpPropertyMulti = New QDpPropertyMulti

        ' Without a command context no control is filled and bReadonly stays False, so the page is
        ' set editable and the base ToDialog still runs.
        If Not CommandContext Is Nothing Then

            'Evaluate views
            For Each oView In CommandContext.Views
                oStructure = CType(oView.ModelObject, QDbStructure)
                ' One structure without change permission makes the whole page read-only. For
                ' example, if three structures are selected and one denies change, bReadonly ends
                ' True.
                bReadonly = bReadonly OrElse Not oStructure.IsChangeGranted
                ' Each view adds one value per property, so the multi-value holders hold as many
                ' entries as there are selected views.
                oPropDescription.Add(oStructure.Text)
                oPropVariables.Add(oStructure.WithVariable)
                oPropZeroSuppression.Add(oStructure.ZeroSuppression)
                oPropUID.Add(oStructure._UID)
            Next

            ' All FromPropertyMulti calls and the DataProvider assignment sit between BeginInit
            ' and EndInit.
            BeginInit()

            ' The technical name is filled only for a single selection. With several views
            ' oPropTechnicalName stays empty and the box is locked.
            If CommandContext.ViewsCount = 1 Then
                oStructure = CType(CommandContext.FirstView.ModelObject, QDbStructure)
                ' A reusable structure shows its Name, locked and never empty. A local one shows
                ' its MapName, which may be edited and left empty.
                If oStructure.Reusable Then
                    oPropTechnicalName.Add(oStructure.Name)
                    oTextBoxTechnicalName.ReadOnly = True
                    oTextBoxTechnicalName.mEmptyTechnicalNameAllowed = False
                Else
                    oPropTechnicalName.Add(oStructure.MapName)
                    oTextBoxTechnicalName.ReadOnly = False
                    oTextBoxTechnicalName.mEmptyTechnicalNameAllowed = True
                End If
                ' The last-changed text and its group's visibility are set only in the
                ' single-selection branch.
                oLastChanged.Text = oStructure(QDeDescriptionType.LastChanged)

                '#20030000004 - 5) the group "last changed" must not be shown for local (i.e. not reusable) objects.
                oGroupLastChanged.Visible = oStructure.Reusable

            Else
                oTextBoxTechnicalName.ReadOnly = True
            End If

            oTextBoxDescription.FromPropertyMulti(oPropDescription)
            oTextBoxTechnicalName.FromPropertyMulti(oPropTechnicalName)
            oZeroSuppression.FromPropertyMulti(oPropZeroSuppression)
            oUID.FromPropertyMulti(oPropUID)

            'variables
            oWithVariable.DataProvider = QDmMetaBase.MetaWithVariable
            oWithVariable.FromPropertyMulti(oPropVariables)

            EndInit()
        End If

        ' The combined read-only state is applied after the controls are loaded and before the
        ' base ToDialog runs.
        [ReadOnly] = bReadonly
        MyBase.ToDialog()

    End Sub

    ''' <summary>
    '''   Returns whether this property page is able to display the passed iModelObject.
    ''' </summary>
    ''' <param name="iModelObject"></param>
    ''' <history>
    '''   22.06.2005	Created (bug #595 only QDbStructure)
    ''' </history>
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean

        ' The base check runs first. The page accepts an object only if the base allows it and it
        ' is a QDbStructure; otherwise it returns False.
        If MyBase.CanDisplay(iModelObject) Then
            Return TypeOf iModelObject Is QDbStructure
        End If
        Return False
    End Function

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Gives the base class the page's own tab control.
    ''' </summary>
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

#End Region

End Class

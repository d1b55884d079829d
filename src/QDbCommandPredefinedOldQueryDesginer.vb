' Rebuilds the older Query Designer window layout by replacing only the docking step of the
' default-layout command. The inherited ExecuteCommand first resets the main form's docking, then
' calls DoDocking, then runs the form's docking postprocessing, so this override only has to place
' the panels. DoDocking places every panel inside one BeginInit/EndInit batch: a tabbed group on
' the left, a tabbed group on the right, and the info provider, filter and a bottom tabbed group
' around the query view. It then sets which panels show and hides every close button.
Imports Syncfusion.Windows.Forms.Tools

''' <summary>
''' Command to create the window layout of QDE 3.0
''' </summary>
Friend Class QDbCommandPredefinedOldQueryDesginer
    Inherits QDbCommandPredefinedDefault

    Protected Overrides Sub Init()
        Init("PredefinedOldQueryDesigner", -1, "ZXU", "Query Designer 3.x")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Sub command to open the old QDE30 docking
    ''' </summary>

    Protected Overrides Sub DoDocking(ByVal iMainForm As QDfMain)
        Dim lBounds As Integer
        Dim lDefaultVisibility As Boolean
        Dim lDefaultCloseButtonVisibility As Boolean
        Dim lDockingManager As DockingManager

        With iMainForm
            Dim lDocuManager As DockingManager = .oDockingManager
            lDockingManager = lDocuManager
            ' Batches all docking changes until EndInit below, so the layout is applied in one
            ' step.
            lDockingManager.BeginInit()
            'XP changes: Set document to be the first and maximized
            lBounds = 400
            ' Documents is docked 400 pixels wide on the form's left. Each of the next five calls
            ' tabs a panel onto the one before it, giving one left group of six tabs.
            lDockingManager.DockControl(.oDocuments, iMainForm, Syncfusion.Windows.Forms.Tools.DockingStyle.Left, lBounds)
            lDockingManager.DockControl(.oConditions, .oDocuments, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oExceptions, .oConditions, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oCells, .oExceptions, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oTabularView, .oCells, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oQueryView, .oTabularView, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)


            lBounds = 225
            ' A second chain on the right side, 225 pixels wide: assistant, task bar and host
            ' properties share one tab group.
            lDockingManager.DockControl(.oAssistant, iMainForm, Syncfusion.Windows.Forms.Tools.DockingStyle.Right, lBounds)
            lDockingManager.DockControl(.oTaskBar, .oAssistant, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oHostProperties, .oTaskBar, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)

            lBounds = 130
            ' Search list, where-used list and message list form a tab group 130 pixels high,
            ' docked below the query view rather than below the whole form.
            lDockingManager.DockControl(.lstSearch, .oQueryView, Syncfusion.Windows.Forms.Tools.DockingStyle.Bottom, lBounds)
            lDockingManager.DockControl(.oWhereUsed, .lstSearch, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)
            lDockingManager.DockControl(.oMessageList, .oWhereUsed, Syncfusion.Windows.Forms.Tools.DockingStyle.Tabbed, lBounds)


            lBounds = 225
            ' The info provider sits 225 pixels wide left of the query view, inside the area the
            ' left group leaves free.
            lDockingManager.DockControl(.oInfoProvider, .oQueryView, Syncfusion.Windows.Forms.Tools.DockingStyle.Left, lBounds)

            lBounds = 150
            ' The filter is docked 150 pixels high above the query view.
            lDockingManager.DockControl(.oFilter, .oQueryView, Syncfusion.Windows.Forms.Tools.DockingStyle.Top, lBounds)


            'Restore visibility states and minimum sizes
            lDockingManager.SetDockVisibility(.oInfoProvider, True)
            lDockingManager.SetDockVisibility(.oFilter, True)
            lDockingManager.SetDockVisibility(.oQueryView, True)
            lDockingManager.SetDockVisibility(.oHostProperties, True)
            lDockingManager.SetDockVisibility(.oTaskBar, True)
            lDockingManager.SetDockVisibility(.oMessageList, True)

            lDefaultVisibility = False
            ' The close-button flag copies False here, before the hide loop, so it stays False
            ' even if lDefaultVisibility changes later.
            lDefaultCloseButtonVisibility = lDefaultVisibility
            ' The other eight panels are hidden. Each keeps its docked place, so it can be shown
            ' again in the same group.
            lDockingManager.SetDockVisibility(.oTabularView, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oCells, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oExceptions, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oConditions, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oDocuments, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oAssistant, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.oWhereUsed, lDefaultVisibility)
            lDockingManager.SetDockVisibility(.lstSearch, lDefaultVisibility)
            lDefaultVisibility = False     'avoid auto hide of close button
            ' The close button is hidden on the six shown panels. Because
            ' lDefaultCloseButtonVisibility is also False, every panel in this layout ends up
            ' without a close button.
            lDockingManager.SetCloseButtonVisibility(.oInfoProvider, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oFilter, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oQueryView, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oHostProperties, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oTaskBar, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oMessageList, lDefaultVisibility)
            lDockingManager.SetCloseButtonVisibility(.oTabularView, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oCells, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oExceptions, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oConditions, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oDocuments, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oAssistant, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.oWhereUsed, lDefaultCloseButtonVisibility)
            lDockingManager.SetCloseButtonVisibility(.lstSearch, lDefaultCloseButtonVisibility)

            ' Activates one shown panel per group, so its tab is in front where several panels
            ' share a group.
            lDockingManager.ActivateControl(.oInfoProvider)
            lDockingManager.ActivateControl(.oFilter)
            lDockingManager.ActivateControl(.oMessageList)
            lDockingManager.ActivateControl(.oHostProperties)

            lDockingManager.EndInit()

            ' Applied after EndInit: keeps the info provider panel at least 150 by 200 pixels.
            lDockingManager.SetControlMinimumSize(.oInfoProvider, New Size(150, 200))
        End With
    End Sub

End Class

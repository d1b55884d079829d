''' <summary>
''' A control of the designer's windows: it sets its texts, images, context menu and commands when
''' the window that holds it is set up.
''' </summary>
Friend Interface IQDControl

    Sub InitTexts()
    Sub InitImageLists()
    Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu)
    Sub InitCommands()
    Property Cursor() As Cursor
    Property TechnicalNamePresentation() As QDeTechnicalNamePresentation

End Interface

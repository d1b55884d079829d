' In this module the default drawing style constants are declared
Module QDdStyleConstants
    Friend Const CROSS_HEADER_COUNT As Integer = 1
    Friend Const CROSS_HEADER_ROW_HEIGHT As Short = 744

    Friend Const CROSS_COL_WIDTH_HEADER As Short = 744

    Friend Const CROSSNORMAL_OFFSET As Integer = 100

    Friend Const CROSS_TEXT_PADDING As Integer = 20
    Friend Const CROSS_ROW_HEIGHT_DEFAULT As Integer = 200
    Friend Const CROSS_COL_WIDTH_DEFAULT As Integer = 2200

    ''' <summary>
    ''' Same value as the header column width and the header row height.
    ''' </summary>
    Friend Const CROSS_COL_WIDTH_MINIMUM As Integer = 744      'restore to 744: Status 100 < Blank Width (Text Format!!??) < 500

    Friend Const CROSS_COL_WIDTH_LINE_TOP As Integer = 12
    Friend Const CROSS_COL_WIDTH_LINE_LEFT As Integer = 12

End Module

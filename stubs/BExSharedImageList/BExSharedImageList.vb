' Stands in for the maker's shared image list library (com.sap.bi.et.BExSharedImageList): one
' ImageList for every tool, addressed by the BExImage ids. The images are blank placeholders.
Imports System.Drawing
Imports System.Windows.Forms

Namespace com.sap.bi.et

    ''' <summary>
    ''' The shared small image list. A BExImage value is the index of its image in SmallImageList;
    ''' the program also adds its own images to the same list and uses some fixed indexes.
    ''' </summary>
    Public NotInheritable Class BExSharedImageList

        ''' <summary>
        ''' The ids the program uses. The values are indexes into SmallImageList; they are numbered
        ''' in alphabetical order, as no caller fixes them.
        ''' </summary>
        Public Enum BExImage As Integer
            Aggregates = 0
            AnalysisOfficeExcel = 1
            AnalysisOfficePPT = 2
            AnalysisOfficeWDApplication = 3
            AnalysisOfficeWDComponent = 4
            AnalysisProcess = 5
            BExProduct = 6
            BroadcastSetting = 7
            Cancel = 8
            Cell = 9
            Change = 10
            Characteristic = 11
            CharacteristicInactive = 12
            Check = 13
            CheckExtended = 14
            Conditions = 15
            ContextMenu = 16
            Copy = 17
            CrystalReport = 18
            CurrencyTranslation = 19
            Cut = 20
            DataTransferProcess = 21
            DebugServerError = 22
            Delete = 23
            Display = 24
            Document = 25
            DocumentNew = 26
            DocumentOpen = 27
            DocumentSaveAs = 28
            Down = 29
            [Error] = 30
            Exceptions = 31
            FavoriteFolderOpen = 32
            FavoriteInsert = 33
            FlatMode = 34
            GoToErrorPosition = 35
            Help = 36
            Hierarchy = 37
            InfoCube = 38
            InfoPackage = 39
            InfoproviderFolder = 40
            Information = 41
            InformationCancel = 42
            InformationError = 43
            KPIDefinition = 44
            KeyFigure = 45
            KeyFigureInactive = 46
            KeyFigureSymbol = 47
            Ok = 48
            Paste = 49
            PlanningSequenceGUI = 50
            PlanningServiceGUI = 51
            Preview = 52
            PreviewL = 53
            Properties = 54
            Query = 55
            Redo = 56
            RefreshNavigation = 57
            Report = 58
            ReportReportInterface = 59
            ReportingAgent = 60
            Save = 61
            Search = 62
            SearchF4 = 63
            SearchNext = 64
            SelectionObject = 65
            SelectionObjectFilter = 66
            SortAscending = 67
            SortDescending = 68
            SortUndefined = 69
            [Structure] = 70
            Symbol = 71
            SystemUserMenu = 72
            Tasks = 73
            TechicalNames = 74
            Template = 75
            Template7X = 76
            Toggle = 77
            ToggleEdit = 78
            TreeCollapse = 79
            TreeExpand = 80
            Undo = 81
            UnitTranslation = 82
            Up = 83
            Value = 84
            Variable = 85
            VariableEqual = 86
            VariableGreater = 87
            VariableGreaterEqual = 88
            VariableHierarchy = 89
            VariableInterval = 90
            VariableLess = 91
            VariableLessEqual = 92
            VariableNotEqual = 93
            VariableNotHierarchy = 94
            VariableNotInterval = 95
            VariablePattern = 96
            VariablePatternExcl = 97
            VariableValueEqual = 98
            VariableValueGreater = 99
            VariableValueGreaterEqual = 100
            VariableValueHierarchy = 101
            VariableValueInterval = 102
            VariableValueLess = 103
            VariableValueLessEqual = 104
            VariableValueNotEqual = 105
            VariableValueNotHierarchy = 106
            VariableValueNotInterval = 107
            View = 108
            Wait = 109
            Warning = 110
            WebItem7X = 111
            WhereUsed = 112
            Xcelsius = 113
        End Enum

        ''' <summary>
        ''' Number of images in the list before the program adds its own: the callers address fixed
        ''' indexes up to 326 (qdgConstants: Dimension = 320, FilterState = 326).
        ''' </summary>
        Private Const cImageCount As Integer = 327

        Private Shared mSmallImageList As ImageList

        Private Sub New()
        End Sub

        ''' <summary>The one shared 16 x 16 image list, filled with blank placeholders.</summary>
        Public Shared ReadOnly Property SmallImageList() As ImageList
            Get
                SyncLock GetType(BExSharedImageList)
                    If mSmallImageList Is Nothing Then
                        Dim lList As New ImageList
                        lList.ColorDepth = ColorDepth.Depth32Bit
                        lList.ImageSize = New Size(16, 16)
                        For lIndex As Integer = 0 To cImageCount - 1
                            lList.Images.Add(New Bitmap(16, 16))
                        Next
                        mSmallImageList = lList
                    End If
                    Return mSmallImageList
                End SyncLock
            End Get
        End Property

        ''' <summary>A copy of the image of iKey.</summary>
        Public Shared Function Image(ByVal iKey As BExImage) As Image
            Return SmallImageList.Images(CInt(iKey))
        End Function

    End Class

End Namespace

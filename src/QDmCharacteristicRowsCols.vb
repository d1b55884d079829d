' Numbers the drilldowns and structures of one rows or columns area and pairs each number with the
' element's text. The area is set through AreaRowsCols, which clears the loaded flag so the next
' LoadValues call can rebuild the numbering from the new area. Without an area the list is marked
' loaded with no values.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

''' <summary>
''' For Rows(Columns) we give back values 01..0x of the drilldowns and structures.
''' </summary>
''' <remarks></remarks>

Partial Friend Class QDmCharacteristicRowsCols
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1UNIVERSAL_PRESENTATION_HIERARCHY_EXPAND_LEVEL"
    ''' <summary>
    ''' Area whose elements are numbered. It stays Nothing until AreaRowsCols is set.
    ''' </summary>
    Private mAreaRowsCols As QDbAreaRowsCols
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        mAreaRowsCols = Nothing
    End Sub
    Public Shared Function Create() As QDmCharacteristicRowsCols
        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmCharacteristicRowsCols
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmCharacteristicRowsCols))

        Return CType(lOfflineCube, QDmCharacteristicRowsCols)
    End Function

    Public Overrides Function LoadValues() As Boolean
        If MyBase.LoadValues() = False Then
            Dim lHierarchNode As QDbElement = Nothing
            ' Numbering starts at 1 and advances only for drilldowns and structures. If Using
            ' yields a drilldown, another element type and a structure, they get "01" and "02".
            ' From 100 on, the "00" format gives three digits.
            Dim lCount As Integer = 1
            If mAreaRowsCols IsNot Nothing Then
                For Each lHierarchNode In mAreaRowsCols.Using
                    If TypeOf lHierarchNode Is QDbDrilldown OrElse TypeOf lHierarchNode Is QDbStructure Then
                        Me.CreateValue(lCount.ToString("00"), lHierarchNode.Text.ValueResolvedPlain)
                        lCount = lCount + 1
                    End If
                Next
            End If
            Me.Values.Loaded = True
        End If

        Return Me.Values.Loaded
    End Function

    Public Property AreaRowsCols() As QDbAreaRowsCols
        Get
            Return mAreaRowsCols
        End Get
        Set(ByVal iAreaRowsCols As QDbAreaRowsCols)
            mAreaRowsCols = iAreaRowsCols
            ' Clearing the flag marks the values stale. The next LoadValues call rebuilds them
            ' from this area if the base call then returns False.
            Me.Values.Loaded = False
        End Set
    End Property
End Class

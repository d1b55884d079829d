' Models a dimension node that groups characteristics and decides whether it appears in a view.
' The header appears only when at least one owned characteristic is not hidden, and the detail
' result comes from the base class first, then the characteristics collection. Both constructors
' end in Init, which sets the dimension icon and IsReloaded. DebugProtocol and GetElementsDeep
' both walk the same characteristics collection.
Option Explicit On
Option Strict On

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl.Log
Imports com.sap.bi.et.gui.control
Friend Class QDbDimensionMeta
    Inherits QDbNamedObject

#Region "member variables"
    ''' <summary>
    ''' Starts empty and is never replaced, so the display checks, the debug protocol and
    ''' GetElementsDeep all read this one instance.
    ''' </summary>
    Private mCharacteristics As New QDcCharacteristic("QDbDimensionMeta")

#End Region

#Region "construktor"

    ''' <summary>
    ''' Both constructors call this after the base constructor, so the icon and reload flag are set
    ''' whichever overload is used.
    ''' </summary>
    Private Sub Init()
        'Icons
        pIconId = QDgConstants.IconId.Dimension
        IsReloaded = True
    End Sub

    Public Sub New(ByVal iName As String)
        MyBase.New(iName, "")
        Init()
    End Sub

    Public Sub New(ByVal iName As String, ByVal iText As String)
        MyBase.New(iName, iText)
        Init()
    End Sub

#End Region

#Region "Public methods"

#Region "Properties"

    Public ReadOnly Property Characteristics() As QDcCharacteristic
        Get
            Return Me.mCharacteristics
        End Get
    End Property

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Collapse is enabled first, but the base is still called with the same ByRef result, so the
    ''' base can change it afterwards.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "Collapse"
                'AP 703500
                QDgGlobal.ToCommandAllowed(True, cResult)
            Case Else
                'nothing
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Stays Suppress unless a visible characteristic exists. For example, three characteristics
    ''' that are all hidden give Suppress and the base is never asked, while one visible
    ''' characteristic returns the base header result.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Dim lResult As QDeToDisplayResult
        lResult = QDeToDisplayResult.Suppress
        If Me.mCharacteristics.Count > 0 Then
            Dim [Char] As QDbCharacteristic
            For Each [Char] In Me.mCharacteristics
                If ([Char].IsHidden = False) Then
                    lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
                    Exit For
                End If
            Next
        End If
        Return lResult
    End Function

    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' The base decides first, and only a Display result is refined; any other base result is
        ' returned unchanged.
        Dim lResult As QDeToDisplayResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
        If lResult = QDeToDisplayResult.Display Then
            ' With no characteristics, the base's Display result is kept rather than asking an
            ' empty collection.
            If Me.mCharacteristics.Count > 0 Then
                lResult = Me.mCharacteristics.ToDisplay(cView, iDisplayContext)
            End If
        End If
        Return lResult
    End Function

    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        ' Lines are written as a hierarchy: the DIM line, then each characteristic one level
        ' deeper, then the indent is restored.
        cProtocol.IsHierarchy = True
        cProtocol.WriteLine("DIM: " + Me.Name.Value + "  [" + Me.Text.ValueResolved + "]")
        cProtocol.Indent()
        Dim c As QDbCharacteristic
        For Each c In Me.mCharacteristics
            c.DebugProtocol(cProtocol)
        Next
        cProtocol.Unindent()
    End Sub

#End Region

#End Region

#Region "Friend methods"

    ''' <summary>
    ''' Collects the variables of every characteristic into cElements, in collection order. The True
    ''' flag is passed to AddRange as it stands.
    ''' </summary>
    Public Sub GetElementsDeep(ByVal cElements As QDcElement)
        Dim lCharacteristic As QDbCharacteristic

        For Each lCharacteristic In Me.Characteristics
            cElements.AddRange(lCharacteristic.Variables, True)
        Next lCharacteristic
    End Sub

#End Region

#Region "Private methods"

#End Region

End Class

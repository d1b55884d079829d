' Gives typed, read-only access to entries of one embedded resource set, loaded lazily through a
' shared ResourceManager that every property goes through. Five properties return a stored Point
' by key and give the default Point (0,0) when the key is absent; one returns a stream. Setting
' Culture before a read changes which localized entries the lookups pick; left as Nothing, the
' manager uses the current UI culture.
Namespace My.Resources

    <System.CodeDom.Compiler.GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     System.Diagnostics.DebuggerNonUserCode()> _
    Friend Class QDfMain

        ''' <summary>
        ''' Created on the first read of ResourceManager and kept for all later lookups.
        ''' </summary>
        Private Shared resourceMan As System.Resources.ResourceManager

        ''' <summary>
        ''' Passed to every lookup; Nothing makes the manager fall back to the thread's current UI
        ''' culture.
        ''' </summary>
        Private Shared resourceCulture As System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As System.Resources.ResourceManager
            Get
                ' The manager is bound to this class's assembly and the resource base name, so
                ' lookups search the resource set embedded in that assembly.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New System.Resources.ResourceManager("com.sap.bi.et.QueryDesigner.QDfMain", GetType(QDfMain).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property oContextMenu_TrayLocation() As System.Drawing.Point
            Get
                ' GetObject returns Nothing for a missing key, which becomes Point.Empty instead
                ' of failing the cast; a stored value of another type makes CType throw
                ' InvalidCastException.
                Dim obj As Object = ResourceManager.GetObject("oContextMenu.TrayLocation", resourceCulture)
                If (obj Is Nothing) Then
                    Return CType(Nothing, System.Drawing.Point)
                Else
                    Return CType(obj, System.Drawing.Point)
                End If
            End Get
        End Property

        Friend Shared ReadOnly Property oEventDispatcher_TrayLocation() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject("oEventDispatcher.TrayLocation", resourceCulture)
                If (obj Is Nothing) Then
                    Return CType(Nothing, System.Drawing.Point)
                Else
                    Return CType(obj, System.Drawing.Point)
                End If
            End Get
        End Property

        Friend Shared ReadOnly Property oMenuManager_BarPositionInfo() As System.IO.UnmanagedMemoryStream
            Get
                ' Unlike the Point properties, no default is substituted here: a missing entry
                ' yields Nothing, and GetStream throws if the entry is not a stream.
                Return ResourceManager.GetStream("oMenuManager.BarPositionInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property oMenuManager_TrayLocation() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject("oMenuManager.TrayLocation", resourceCulture)
                If (obj Is Nothing) Then
                    Return CType(Nothing, System.Drawing.Point)
                Else
                    Return CType(obj, System.Drawing.Point)
                End If
            End Get
        End Property

        Friend Shared ReadOnly Property oPopupMenusManager_TrayLocation() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject("oPopupMenusManager.TrayLocation", resourceCulture)
                If (obj Is Nothing) Then
                    Return CType(Nothing, System.Drawing.Point)
                Else
                    Return CType(obj, System.Drawing.Point)
                End If
            End Get
        End Property

        Friend Shared ReadOnly Property pToolTip_TrayLocation() As System.Drawing.Point
            Get
                Dim obj As Object = ResourceManager.GetObject("pToolTip.TrayLocation", resourceCulture)
                If (obj Is Nothing) Then
                    Return CType(Nothing, System.Drawing.Point)
                Else
                    Return CType(obj, System.Drawing.Point)
                End If
            End Get
        End Property
    End Class
End Namespace

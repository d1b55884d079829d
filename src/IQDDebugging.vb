''' <summary>
''' Debug output of the views that show an object.
''' </summary>
Friend Interface IQDDebugging

    Sub DebugViews()

End Interface

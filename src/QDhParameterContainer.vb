''' <summary>
''' Stores a delegate with its arguments so the call can run later through Execute, which invokes it
''' late-bound after checking the argument count.
''' </summary>
Friend Class QDhParameterContainer
    Private mDelegate As System.Delegate
    Private mParameter() As Object

    Public Sub New(ByVal iDelegate As System.Delegate, ByVal ParamArray iParameter() As Object)
        mDelegate = iDelegate
        mParameter = iParameter
    End Sub

    Public Sub Execute()

        com.sap.bi.et.common.appl.Log.Debug.Assert(mDelegate.Method.GetParameters.Length = mParameter.Length, QDgGlobal.DisplayClassAndMethod & "- Wrong number of parameters", "")

        Try
            mDelegate.DynamicInvoke(mParameter)
        Catch ex As Exception
            Throw
        End Try

    End Sub



End Class

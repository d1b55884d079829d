Imports System.Text.RegularExpressions

''' <summary>
''' Base class for integer properties 
''' </summary>
Friend Class QDpInteger
    Inherits QDpPropertyBase

#Region "constructor"

    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region

#Region " Values "


    <System.Diagnostics.CodeAnalysis.SuppressMessage("Smart.Maintainability", "S3217:ExplicitCast")> _
    Public Shadows Property Value() As Integer
        Get
            ' Reading has a side effect: if the stored value cannot be converted, it is reset
            ' to 0 and Message is cleared. CInt rounds halves to even, so 2.5 gives 2.
            Value = 0
            Try
                Value = CInt(MyBase.Value)
            Catch aException As Exception
                MyBase.Value = 0
                Value = 0
                Message = Nothing
            End Try
        End Get
        Set(ByVal Value As Integer)
            MyBase.Value = Value
        End Set
    End Property

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Smart.Maintainability", "S3217:ExplicitCast")> _
    Public Shadows Function ValueDefault() As Integer
        Return CInt(MyBase.ValueDefault())
    End Function

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Smart.Maintainability", "S3217:ExplicitCast")> _
    Public Shadows Function ValueResolved() As Integer
        Return CInt(MyBase.ValueResolved())
    End Function

    Public Overridable Property AbapValue() As String
        Get
            ' The default value reads as "" rather than a number.
            If IsDefault Then
                Return ""
            Else
                Return Value.ToString()
            End If
        End Get
        Set(ByVal Value As String)
            ' Blank input clears the value back to Nothing. Otherwise Val reads the leading
            ' number: "12abc" gives 12 and "abc" gives 0. A number outside the Integer range
            ' makes CInt raise OverflowException.
            If QDgGlobal.Normalize(Value) = "" Then
                MyBase.Value = Nothing
            Else
                MyBase.Value = CInt(Val(Value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' attribute for AbapValue(integer, not ''), for each value of the string padded with '0' on the left side up to the length of iNumDigits
    ''' </summary>
    ''' <param name="iNumDigits">length of string in output</param>
    ''' <remarks>
    ''' Example: AbapValue="3", Me.AbapValue(4) = "0003"
    ''' </remarks>
    Public ReadOnly Property AbapValue(ByVal iNumDigits As Integer) As String
        Get
            ' PadLeft never truncates: "12345" with 4 digits stays "12345". A default value
            ' gives all zeros, e.g. "0000", and "-3" becomes "00-3".
            Return Me.AbapValue.PadLeft(iNumDigits, "0"c)
        End Get
    End Property

#End Region

#Region "Helper"

    ''' <summary>
    ''' Checks if given value is an integer value or not
    ''' </summary>
    ''' <param name="iValue">integer as caption</param>
    ''' <returns>true is the value is an integer</returns>
    Public Shared Function IsInteger(ByVal iValue As String) As Boolean
        ' Accepts an optional sign followed by digits only, with no spaces or decimals and no
        ' range check, so "99999999999" passes. A Nothing argument makes Match throw.
        Dim aRegex As Regex = New Regex("^[-+]?\d+$")
        Dim aMatch As Match = aRegex.Match(iValue)
        Return aMatch.Success
    End Function

#End Region
End Class

' Lets the forms designer write a QDuTaskBarItem into generated code as a constructor call instead
' of a byte stream. CanConvertTo accepts InstanceDescriptor as a target. ConvertTo builds a
' descriptor that points at the five-argument constructor and carries the item's current Text,
' ForeColor, ImageIndex, Tag and Visible. Every other value or target goes to the base converter.
Option Explicit On 
Option Strict On
Imports System.Drawing
Imports Syncfusion.ComponentModel
Imports System.ComponentModel.Design.Serialization
Imports System.Reflection

''' <summary>Specifies the TypeConverter for the QDuTaskBarItem class, needed for Forms Serialization</summary>
Friend Class QDhTaskBarItemConverter
    Inherits ByteStreamTypeConverter

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(InstanceDescriptor) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        Dim lInstanceDescriptor As InstanceDescriptor
        If destinationType Is GetType(InstanceDescriptor) AndAlso TypeOf value Is Syncfusion.Windows.Forms.Tools.XPTaskBarItem Then
            If TypeOf value Is QDuTaskBarItem Then
                Dim btn As QDuTaskBarItem = CType(value, QDuTaskBarItem)
                ' An upper bound of 4 gives five slots. The type order must match the
                ' constructor's parameter order exactly, or GetConstructor returns Nothing and
                ' conversion falls through to the base.
                Dim lParamTypes(4) As Type
                lParamTypes(0) = GetType(String)
                lParamTypes(1) = GetType(Color)
                lParamTypes(2) = GetType(Integer)
                lParamTypes(3) = GetType(Object)
                lParamTypes(4) = GetType(Boolean)

                Dim ci As ConstructorInfo = GetType(QDuTaskBarItem).GetConstructor(lParamTypes)
                If Not ci Is Nothing Then
                    ' Arguments are stored in the same order as the types, so the generated code
                    ' calls New(Text, ForeColor, ImageIndex, Tag, Visible).
                    Dim lParams(4) As Object
                    lParams(0) = btn.Text
                    lParams(1) = btn.ForeColor
                    lParams(2) = btn.ImageIndex
                    lParams(3) = btn.Tag
                    lParams(4) = btn.Visible
                    lInstanceDescriptor = New InstanceDescriptor(ci, lParams)
                    Return lInstanceDescriptor
                End If
            End If
        End If
        ' Plain XPTaskBarItem values, and any target other than InstanceDescriptor, end up here.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class

Imports System.Windows

''' <summary>
''' Specifies the default row height in a grid.
''' </summary>
<System.ComponentModel.TypeConverterAttribute(GetType(CaptionHeightConverter))> _
Public Structure CaptionHeight

	''' <summary>
	''' The value Double.MaxValue is reserved to mean DefaultHeight, so a height built from it
	''' cannot be told apart from DefaultHeight.
	''' </summary>
	Public Sub New(ByVal value As Double)
		_Value = value
	End Sub

	Private _Value As Double

	''' <summary>
	''' Gets the Value of this CaptionHeight.
	''' </summary>
	Public ReadOnly Property Value As Double?
		Get
			' The reserved value surfaces as Nothing, so callers test for a null value instead of
			' comparing against Double.MaxValue.
			If _Value = Double.MaxValue Then
				Return Nothing
			Else
				Return _Value
			End If
		End Get
	End Property

	''' <summary>
	''' Gets the hash code for this CaptionHeight.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		Return _Value.GetHashCode
	End Function

	''' <summary>
	''' Returns the string representation of this CaptionHeight.
	''' </summary>
	Public Overrides Function ToString() As String
		If IsNothing(Value) Then
			' This token must match the one ConvertFrom checks for, so that text written here can
			' be read back.
			Return "DefaultHeight"
		Else
			Return _Value.ToString
		End If
	End Function

	''' <summary>
	''' Determines if the provided object is equivalent to this CaptionHeight.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		If IsNothing(obj) Then Return False
		If Not TypeOf obj Is CaptionHeight Then Return False
		' Equality compares the stored doubles, and both operators rest on it.
		Return _Value.Equals(CType(obj, CaptionHeight)._Value)
	End Function

	''' <summary>
	''' Returns true if two CaptionHeights are equivalent.
	''' </summary>
	Public Shared Operator =(ByVal left As CaptionHeight, ByVal right As CaptionHeight) As Boolean
		Return left.Equals(right)
	End Operator

	''' <summary>
	''' Returns true if two CaptionHeights are not equivalent.
	''' </summary>
	Public Shared Operator <>(ByVal left As CaptionHeight, ByVal right As CaptionHeight) As Boolean
		Return Not left.Equals(right)
	End Operator

	''' <summary>
	''' Returns the default CaptionHeight.
	''' </summary>
	Public Shared ReadOnly DefaultHeight As CaptionHeight = New CaptionHeight(Double.MaxValue)
End Structure

''' <summary>
''' TypeConverter to convert strings to CaptionHeight structures.
''' </summary>
Public Class CaptionHeightConverter
    Inherits System.ComponentModel.TypeConverter

    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        Return sourceType Is GetType(String) Or _
               sourceType Is GetType(Double)
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        Return destinationType Is GetType(String) Or _
               destinationType Is GetType(Double)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            If value = "DefaultHeight" Then
                Return CaptionHeight.DefaultHeight
            Else
                ' Other text must parse as a Double in the given culture (the thread culture when
                ' none is given), and non-numeric text throws.
                Return New CaptionHeight(Double.Parse(value, culture))
            End If
        ElseIf TypeOf value Is Double Then
            Return New CaptionHeight(value)
        Else
            ' Unsupported source types yield Nothing rather than an exception.
            Return Nothing
        End If
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(String) Then
            Return value.ToString
        ElseIf destinationType Is GetType(Double) Then
            Return CType(value, CaptionHeight).Value
        Else
            Return Nothing
        End If
    End Function
End Class

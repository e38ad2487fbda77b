' Holds a window frame thickness as four optional sides. Nothing, written "*", leaves a side
' unset, and all sides -1 mean Full. The type converter sends strings through Parse and rounds WPF
' Thickness sides to Integer. ToString writes the left, top, right, bottom comma form that Parse
' reads back.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Windows

<TypeConverter(GetType(WindowFrameThicknessConverter))> _
Public Structure WindowFrameThickness
#Region "Variables"
    ''' <summary>
    ''' The constructor accepts -1 only when all four sides are -1, and Parse returns this instance
    ''' for the exact text "Full".
    ''' </summary>
    Public Shared ReadOnly Full As WindowFrameThickness = New WindowFrameThickness(-1, -1, -1, -1)
    Private _TopFrame As Double?
    Private _LeftFrame As Double?
    Private _BottomFrame As Double?
    Private _RightFrame As Double?
    Public Shared ReadOnly DefaultHeight As CaptionHeight = CaptionHeight.DefaultHeight
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sides arrive as Integer? and are stored as Double?, so set sides are whole numbers. For
    ''' example, three -1 sides and a 0 throw ArgumentException, while four -1 sides build a value
    ''' equal to Full.
    ''' </summary>
    Public Sub New(leftFrame As Integer?, topFrame As Integer?, rightFrame As Integer?, bottomFrame As Integer?)
        If leftFrame = -1 Or topFrame = -1 Or rightFrame = -1 Or bottomFrame = -1 Then
            If Not (leftFrame = -1 And topFrame = -1 And rightFrame = -1 And bottomFrame = -1) Then Throw New ArgumentException("The parameters for a WindowFrameThickness instance must not be negative unless they are all set to -1.")
        End If

        _TopFrame = topFrame
        _LeftFrame = leftFrame
        _BottomFrame = bottomFrame
        _RightFrame = rightFrame
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property TopFrame() As Double?
        Get
            Return _TopFrame
        End Get
    End Property
    Public ReadOnly Property LeftFrame() As Double?
        Get
            Return _LeftFrame
        End Get
    End Property
    Public ReadOnly Property BottomFrame() As Double?
        Get
            Return _BottomFrame
        End Get
    End Property
    Public ReadOnly Property RightFrame() As Double?
        Get
            Return _RightFrame
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Sides 1, 2, 3 and Nothing give "1, 2, 3, *". Full is written as "-1, -1, -1, -1", which
    ''' parses back to a value equal to Full.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        If IsNothing(LeftFrame) Then sb.Append("*") Else sb.Append(LeftFrame.ToString)
        sb.Append(", ")
        If IsNothing(TopFrame) Then sb.Append("*") Else sb.Append(TopFrame.ToString)
        sb.Append(", ")
        If IsNothing(RightFrame) Then sb.Append("*") Else sb.Append(RightFrame.ToString)
        sb.Append(", ")
        If IsNothing(BottomFrame) Then sb.Append("*") Else sb.Append(BottomFrame.ToString)
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Accepts "Full", one value for all sides, or four comma-separated values; spaces are removed
    ''' and "*" means Nothing. Numbers are read in the given culture, or the thread culture when
    ''' none is given. Other counts throw ArgumentException, and an empty part fails in
    ''' Double.Parse.
    ''' </summary>
    Public Shared Function Parse(str As String, Optional culture As IFormatProvider = Nothing) As WindowFrameThickness
        If str = "Full" Then Return WindowFrameThickness.Full
        Dim doubles As New List(Of Double?)
        Dim buf As String = ""
        ' Spaces are stripped only after the "Full" check, so " Full" reaches Double.Parse and
        ' fails.
        str = str.Replace(" ", "")
        ' Every comma splits a part, so a comma can never act as a decimal separator: "1,5" yields
        ' two parts.
        For Each cc As Char In str
            If cc = "," Then
                If buf = "*" Then
                    doubles.Add(Nothing)
                Else
                    doubles.Add(Double.Parse(buf, culture))
                End If
                buf = ""
            Else
                buf &= cc
            End If
        Next
        If buf = "*" Then
            doubles.Add(Nothing)
        Else
            doubles.Add(Double.Parse(buf, culture))
        End If
        ' CType rounds each part to Integer? before construction. A single part fills all four
        ' sides, so "*" gives four unset sides and "4" gives 4 on each side. Two or three parts,
        ' such as "1,2", throw.
        If doubles.Count = 1 Then
            Return New WindowFrameThickness(CType(doubles(0), Integer?), CType(doubles(0), Integer?), CType(doubles(0), Integer?), CType(doubles(0), Integer?))
        ElseIf doubles.Count = 4 Then
            Return New WindowFrameThickness(CType(doubles(0), Integer?), CType(doubles(1), Integer?), CType(doubles(2), Integer?), CType(doubles(3), Integer?))
        Else
            Throw New ArgumentException
        End If
    End Function

    ''' <summary>
    ''' Adds a quarter of each side, or Integer.MaxValue / 8 for an unset side, and rounds back to
    ''' Integer after each addition. Four sides of 4 give 4. Both (1, 2, 3, 4) and (4, 3, 2, 1) hash
    ''' to 2, though Equals tells them apart.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim res As Integer
        If IsNothing(LeftFrame) Then res += Integer.MaxValue / 8 Else res += LeftFrame / 4
        If IsNothing(RightFrame) Then res += Integer.MaxValue / 8 Else res += RightFrame / 4
        If IsNothing(TopFrame) Then res += Integer.MaxValue / 8 Else res += TopFrame / 4
        If IsNothing(BottomFrame) Then res += Integer.MaxValue / 8 Else res += BottomFrame / 4
        Return res
    End Function

    ''' <summary>
    ''' Rejects Nothing and other types, then compares each side pair through
    ''' StaticMethods.EqualsOperatorNothingSafe. The non-short-circuit And evaluates all four
    ''' comparisons.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If IsNothing(obj) Then Return False
        If Not (TypeOf obj Is WindowFrameThickness) Then Return False
        Dim wft As WindowFrameThickness = CType(obj, WindowFrameThickness)
        Return StaticMethods.EqualsOperatorNothingSafe(wft.LeftFrame, LeftFrame) And
            StaticMethods.EqualsOperatorNothingSafe(wft.TopFrame, TopFrame) And
            StaticMethods.EqualsOperatorNothingSafe(wft.RightFrame, RightFrame) And
            StaticMethods.EqualsOperatorNothingSafe(wft.BottomFrame, BottomFrame)
    End Function

    Public Shared Operator =(left As WindowFrameThickness, right As WindowFrameThickness) As Boolean
        Return left.Equals(right)
    End Operator
    Public Shared Operator <>(left As WindowFrameThickness, right As WindowFrameThickness) As Boolean
        Return Not left.Equals(right)
    End Operator
#End Region
End Structure
''' <summary>
''' Unsupported inputs and targets return Nothing instead of deferring to the base converter.
''' </summary>
Public Class WindowFrameThicknessConverter
    Inherits TypeConverter

    Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
        Return sourceType Is GetType(String) Or sourceType Is GetType(Thickness)
    End Function
    Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As Type) As Boolean
        Return destinationType Is GetType(String) Or destinationType Is GetType(Thickness)
    End Function
    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        If TypeOf value Is String Then Return WindowFrameThickness.Parse(value, culture)
        If TypeOf value Is Thickness Then
            Dim t As Thickness = CType(value, Thickness)
            ' CInt rounds each Thickness side. A Thickness with every side -1 gives a value equal
            ' to Full, while mixing -1 with other sides throws in the constructor.
            Return New WindowFrameThickness(CInt(t.Left), CInt(t.Top), CInt(t.Right), CInt(t.Bottom))
        End If
        Return Nothing
    End Function
    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        If destinationType Is GetType(String) Then Return value.ToString
        If destinationType Is GetType(Thickness) Then
            Dim wft As WindowFrameThickness = CType(value, WindowFrameThickness)
            ' Value throws InvalidOperationException for a side that is Nothing, so only fully set
            ' values convert to Thickness.
            Return New Thickness(wft.LeftFrame.Value, wft.TopFrame.Value, wft.RightFrame.Value, wft.BottomFrame.Value)
        End If
        Return Nothing
    End Function
End Class

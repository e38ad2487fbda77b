' Helpers for comparing values that may be Nothing, and for moving grid row heights and column
' widths between definition collections and GridLength arrays. CopyFrom and GetGridLengths act as
' inverses, so sizes read into an array can be written back unchanged and in the same order.
Imports System.Windows

Public Module StaticMethods
	
	''' <summary>
	''' Checks equality between two object while avoiding if nothing Then test.
	''' </summary>
	Public Function EqualsOperatorNothingSafe(ByVal left As Object, ByVal right As Object) As Boolean
		' When both are Nothing the values count as equal, and when exactly one is Nothing they
		' are unequal.
		If IsNothing(left) And IsNothing(right) Then Return True
		If IsNothing(left) Xor IsNothing(right) Then Return False
		' Both operands are Object, so the = comparison is resolved at run time from the values'
		' actual types.
		Return left = right
	End Function


    <System.Runtime.CompilerServices.Extension>
    Friend Sub CopyFrom(toCollection As Controls.RowDefinitionCollection, fromCollection As GridLength())
        ' Clearing first leaves exactly one definition per array entry, in array order; an empty
        ' array leaves no definitions.
        toCollection.Clear()
        For Each length In fromCollection
            Dim row As New Controls.RowDefinition()
            row.Height = length
            toCollection.Add(row)
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension>
    Friend Sub CopyFrom(toCollection As Controls.ColumnDefinitionCollection, fromCollection As GridLength())
        toCollection.Clear()
        For Each length In fromCollection
            Dim column As New Controls.ColumnDefinition()
            column.Width = length
            toCollection.Add(column)
        Next
    End Sub

    ''' <summary>
    ''' The lengths are returned in collection order, and an empty collection gives an empty array.
    ''' </summary>
    Function GetGridLengths(rows As Controls.RowDefinitionCollection) As GridLength()
        Dim result As New List(Of GridLength)
        For Each row In rows
            result.Add(row.Height)
        Next
        Return result.ToArray
    End Function

    Function GetGridLengths(columns As Controls.ColumnDefinitionCollection) As GridLength()
        Dim result As New List(Of GridLength)
        For Each column In columns
            result.Add(column.Width)
        Next
        Return result.ToArray
    End Function
End Module

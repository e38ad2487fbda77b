''' <summary>
''' Checks WindowFrameThickness parsing, printing and equality through its public members: one
''' number sets all four sides, four comma-separated entries set each side with "*" leaving that
''' side null, and any other count throws ArgumentException. ToString output must parse back to an
''' equal value. Equality compares all four sides and is false for other types, -1 is accepted only
''' when every side has it, and "Full" means -1 on each side, unlike "*".
''' </summary>
Public Class WindowFrameThicknessTests

    <Fact>
    Public Sub ParseReadsOneValueForAllSidesAndFourValuesWithStars()
        Dim one = WindowFrameThickness.Parse("8")
        Assert.Equal(New WindowFrameThickness(8, 8, 8, 8), one)
        Dim four = WindowFrameThickness.Parse("4, *, 2, 10")
        Assert.Equal(4.0, four.LeftFrame)
        Assert.Null(four.TopFrame)
        Assert.Equal(2.0, four.RightFrame)
        Assert.Equal(10.0, four.BottomFrame)
    End Sub

    <Fact>
    Public Sub ParseThrowsOnAWrongCountOfValues()
        Assert.Throws(Of ArgumentException)(Function() WindowFrameThickness.Parse("1, 2"))
    End Sub

    <Fact>
    Public Sub ToStringIsReadBackByParse()
        Dim thickness = New WindowFrameThickness(3, Nothing, 5, 0)
        Assert.Equal("3, *, 5, 0", thickness.ToString())
        ' Round-tripping a value with a "*" side shows that the null side survives printing and
        ' parsing.
        Assert.Equal(thickness, WindowFrameThickness.Parse(thickness.ToString()))
    End Sub

    <Fact>
    Public Sub EqualityComparesEachSideAndRejectsOtherTypes()
        Assert.True(New WindowFrameThickness(1, 2, 3, 4) = New WindowFrameThickness(1, 2, 3, 4))
        Assert.True(New WindowFrameThickness(1, 2, 3, 4) <> New WindowFrameThickness(1, 2, 3, Nothing))
        Assert.False(New WindowFrameThickness(1, 2, 3, 4).Equals("1, 2, 3, 4"))
    End Sub

    <Fact>
    Public Sub MinusOneIsAllowedOnlyOnAllFourSides()
        Assert.Throws(Of ArgumentException)(Function() New WindowFrameThickness(-1, 0, -1, -1))
        Assert.Equal(-1.0, New WindowFrameThickness(-1, -1, -1, -1).TopFrame)
    End Sub

    <Fact>
    Public Sub FullIsMinusOneOnEverySideAndNotStars()
        Dim full = WindowFrameThickness.Parse("Full")
        Assert.Equal(WindowFrameThickness.Parse("-1"), full)
        Assert.Equal(WindowFrameThickness.Parse("-1, -1, -1, -1"), full)
        Assert.NotEqual(WindowFrameThickness.Parse("*"), full)
    End Sub
End Class

Imports System.ComponentModel
Imports System.Globalization

Public Class CaptionHeightTests

    <Fact>
    Public Sub DefaultHeightHasNoValueAndItsOwnText()
        ' DefaultHeight stores the reserved Double.MaxValue, which Value reports as Nothing, while
        ' ToString writes the token the converter reads back.
        Assert.Null(CaptionHeight.DefaultHeight.Value)
        Assert.Equal("DefaultHeight", CaptionHeight.DefaultHeight.ToString())
        Assert.Equal(30.0, New CaptionHeight(30).Value)
    End Sub

    <Fact>
    Public Sub ConverterReadsTextAndDoubles()
        Dim converter As TypeConverter = New CaptionHeightConverter
        ' A Nothing culture makes the "24" case below parse with the thread culture.
        Assert.Equal(Of Object)(CaptionHeight.DefaultHeight, converter.ConvertFrom(Nothing, Nothing, "DefaultHeight"))
        Assert.Equal(Of Object)(New CaptionHeight(24), converter.ConvertFrom(Nothing, Nothing, "24"))
        Assert.Equal(Of Object)(New CaptionHeight(24), converter.ConvertFrom(Nothing, Nothing, 24.0))
        ' An Integer is neither String nor Double, so ConvertFrom returns Nothing instead of
        ' throwing.
        Assert.Null(converter.ConvertFrom(Nothing, Nothing, 24))
    End Sub

    <Fact>
    Public Sub ConvertersReadTextInTheCultureTheyAreGiven()
        Dim threadCulture = CultureInfo.CurrentCulture
        ' German culture uses a comma as decimal separator, so "1.5" below would read differently
        ' if the passed culture were ignored.
        CultureInfo.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal(Of Object)(New CaptionHeight(1.5), New CaptionHeightConverter().ConvertFrom(Nothing, CultureInfo.InvariantCulture, "1.5"))
            Assert.Equal(Of Object)(New WindowFrameThickness(2, 2, 2, 2), WindowFrameThickness.Parse("2.5", CultureInfo.InvariantCulture))
        Finally
            ' Restoring in Finally keeps the culture change from leaking into later tests, even
            ' when an assertion fails.
            CultureInfo.CurrentCulture = threadCulture
        End Try
    End Sub

    <Fact>
    Public Sub ConverterWritesTextAndDoubles()
        Dim converter As TypeConverter = New CaptionHeightConverter
        Assert.Equal(Of Object)("DefaultHeight", converter.ConvertTo(Nothing, Nothing, CaptionHeight.DefaultHeight, GetType(String)))
        Assert.Equal(Of Object)("30", converter.ConvertTo(Nothing, Nothing, New CaptionHeight(30), GetType(String)))
        Assert.Equal(Of Object)(30.0, converter.ConvertTo(Nothing, Nothing, New CaptionHeight(30), GetType(Double)))
        ' DefaultHeight has no numeric Value, so converting it to Double yields Nothing.
        Assert.Null(converter.ConvertTo(Nothing, Nothing, CaptionHeight.DefaultHeight, GetType(Double)))
    End Sub
End Class

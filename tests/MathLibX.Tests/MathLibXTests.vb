Imports MathLibX
Imports Xunit

Public Class MathLibXTests

    ''' <summary>
    ''' Zero at x = 3 and x = -1, with its vertex at (1, -4); on [0, 10] only x = 3 lies inside,
    ''' since f(0) = -3 and f(10) = 77.
    ''' </summary>
    Private Shared Function Parabola(ByVal x As Double) As Double
        Return (x - 1) * (x - 1) - 4
    End Function

    ''' <summary>
    ''' Ignores numco and uses the first two coefficients as intercept and slope, in the shape of
    ''' model that FitData calls.
    ''' </summary>
    Private Shared Function Line(ByVal x As Double, ByVal co() As Double, ByVal numco As Long) As Double
        Return co(0) + co(1) * x
    End Function

    <Fact>
    Public Sub PolyfitFitsAKnownPolynomialAndFitDataACallersFunction()
        Dim fit As New LeastSqX()
        Dim xd() As Double = {0, 1, 2, 3, 4, 5}
        Dim yd(5) As Double
        For i = 0 To 5
            ' The data are exact values of 1 + 2x + 3x^2, so a three-term fit must recover them,
            ' with co(0) as the constant term.
            yd(i) = 1 + 2 * xd(i) + 3 * xd(i) * xd(i)
        Next
        Dim co(2) As Double
        Dim stdev As Double
        Assert.True(fit.polyfit(6, 3, xd, yd, co, stdev) > 0)
        Assert.Equal({1.0, 2.0, 3.0}, co.Select(Function(c) Math.Round(c, 6)))

        ' Equal sigmas give every point the same weight.
        Dim sig() As Double = {1, 1, 1, 1, 1, 1}
        ' The values run 4, 3.5, 3, 2.5, 2, 1.5.
        Dim lineYd() As Double = xd.Select(Function(x) 4 - 0.5 * x).ToArray()
        Dim lineCo(1) As Double
        Dim p(,) As Double = Nothing
        Dim chi As Double
        Assert.True(fit.FitData(6, 2, xd, lineYd, sig, AddressOf Line, lineCo, p, chi, stdev) > 0)
        Assert.Equal(4.0, lineCo(0), 6)
        Assert.Equal(-0.5, lineCo(1), 6)

        ' From a starting guess with a large coefficient, whose difference step must survive rounding.
        lineCo = {1000000.0, 1.0}
        ' lineCo now holds the previous result, replaced by the new starting guess before this
        ' call.
        Assert.True(fit.FitData(6, 2, xd, lineYd, sig, AddressOf Line, lineCo, p, chi, stdev) > 0)
        Assert.Equal(4.0, lineCo(0), 6)
        Assert.Equal(-0.5, lineCo(1), 6)
    End Sub

    <Fact>
    Public Sub PolyfitReturnsMinusOneWhenTheArraysAreShortOrTheFitIsSingular()
        Dim co(1) As Double
        Dim stdev As Double
        ' The first call asks for 5 points but gets arrays of 2; in the second, every x is 1, so a
        ' line's slope cannot be determined.
        Assert.Equal(-1L, New LeastSqX().polyfit(5, 2, New Double() {0, 1}, New Double() {0, 1}, co, stdev))
        Assert.Equal(-1L, New LeastSqX().polyfit(3, 2, New Double() {1, 1, 1}, New Double() {0, 1, 2}, co, stdev))
    End Sub

    <Fact>
    Public Sub FftThenIfftAndCfftThenIcfftGiveTheDataBack()
        Dim fft As New FFTX()
        ' Sixteen values for a count of 8, with every second slot zero.
        Dim data() As Double = {1, 0, 2, 0, 3, 0, 4, 0, 0, 0, -1, 0, 5, 0, 2, 0}
        Dim original = data.ToArray()
        fft.FFT(data, 8)
        ' Checks that the transform changed the data, so the round trip below is not trivially
        ' equal.
        Assert.NotEqual(original, data)
        fft.IFFT(data, 8)
        ' Rounding to 9 places absorbs floating-point error; equality then shows that IFFT undoes
        ' FFT including its scaling.
        Assert.Equal(original, data.Select(Function(d) Math.Round(d, 9)))

        Dim re() As Double = {1, 2, 3, 4}
        Dim im() As Double = {0, 1, 0, -1}
        fft.CFFT(re, im, 4)
        fft.ICFFT(re, im, 4)
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, re.Select(Function(d) Math.Round(d, 9)))
        Assert.Equal({0.0, 1.0, 0.0, -1.0}, im.Select(Function(d) Math.Round(d, 9)))
    End Sub

    <Fact>
    Public Sub RootxFindsARootAnExtremumAndAVertex()
        Dim root As New RootX()
        Dim x, y As Double
        ' A result of 0 marks success, and x = 3 is the only root of Parabola in [0, 10].
        Assert.Equal(0L, root.rootfind(0, 10, 0.000001, x, y, AddressOf Parabola))
        Assert.Equal(3.0, x, 4)
        ' The vertex at x = 1 lies inside [-3, 4], giving y = -4.
        Assert.Equal(0L, root.minmaxfind(-3, 4, 0.000001, x, y, AddressOf Parabola))
        Assert.Equal(1.0, x, 4)
        Assert.Equal(-4.0, y, 4)
        Assert.Equal(1.0, root.maxcalc(-1, 0, 2, 4, 1, 1), 9)
    End Sub

    <Fact>
    Public Sub ColumnSortSortsRowsByAColumnInBothOrders()
        Dim sorter As New SortX()
        Dim data(,) As Double = {{5, 50}, {2, 20}, {9, 90}}
        ' Ascending order is the default here, and the second column travels with its row.
        Assert.Equal(1L, sorter.ColumnSort_Double(data, 3, 2, 0))
        Assert.Equal(New Double(,) {{2, 20}, {5, 50}, {9, 90}}, data)
        ' SortOrder = 1 reverses the order; sorting by column 1 gives 90, 50, 20.
        sorter.SortOrder = 1
        Assert.Equal(1L, sorter.ColumnSort_Double(data, 3, 2, 1))
        Assert.Equal(New Double(,) {{9, 90}, {5, 50}, {2, 20}}, data)
    End Sub

    <Fact>
    Public Sub EncryptRoundTripsAndRefusesAWrongPassword()
        Dim crypt As New EncriptX()
        Dim text = "Vital signs 120/80"
        Assert.True(crypt.encrypt("secret", text, True))
        Assert.NotEqual("Vital signs 120/80", text)
        ' Keeps the ciphertext, because the next call decrypts text in place.
        Dim locked = text
        Assert.True(crypt.encrypt("secret", text, False))
        Assert.Equal("Vital signs 120/80", text)
        ' A different password makes decryption report failure.
        Assert.False(crypt.encrypt("wrong!", locked, False))

        ' Every character code from 0 to 255 comes back, 255 included.
        Dim all = New String(Enumerable.Range(0, 256).Select(Function(c) Chr(c)).ToArray())
        text = all
        Assert.True(crypt.encrypt("secret", text, True))
        Assert.True(crypt.encrypt("secret", text, False))
        Assert.Equal(all, text)
    End Sub
End Class

' Calls each MathLibX control on data it makes and prints the results.
Imports MathLibX

Module Example
    Function Cubic(ByVal x As Double) As Double
        ' At x = 2 this gives 8 - 4 - 5 = -1 and at x = 3 it gives 27 - 6 - 5 = 16, so the sign
        ' changes across the bracket that Main passes to rootfind.
        Return x * x * x - 2 * x - 5
    End Function

    Sub Main()
        Dim xd() As Double = {0, 1, 2, 3, 4}
        ' For x = 0..4 this gives 2, 1.5, 2, 3.5, 6, which are exact values of a quadratic, so the
        ' fit should come back as 2, -1, 0.5.
        Dim yd() As Double = xd.Select(Function(x) 2 - x + 0.5 * x * x).ToArray()
        Dim co(2) As Double
        Dim stdev As Double
        Dim cycles = New LeastSqX().polyfit(5, 3, xd, yd, co, stdev)
        Console.WriteLine("polyfit of y = 2 - x + 0.5x^2 ({0} cycles): {1:F4}, {2:F4}, {3:F4}", cycles, co(0), co(1), co(2))

        Dim fft As New FFTX()
        ' The count passed is 4 while the array holds 8 values, so each point takes two slots,
        ' with the second slot zero here.
        Dim data() As Double = {1, 0, 1, 0, 1, 0, 1, 0}
        fft.FFT(data, 4)
        Console.WriteLine("FFT of a constant signal: " & String.Join(", ", data))

        Dim root, y As Double
        Call New RootX().rootfind(2, 3, 0.000001, root, y, AddressOf Cubic)
        Console.WriteLine("root of x^3 - 2x - 5 in [2, 3]: {0:F6}", root)

        Dim rows(,) As Double = {{3, 30}, {1, 10}, {2, 20}}
        ' The arguments are 3 rows, 2 columns and sort column 0; whole rows move, so column 0
        ' should read 1, 2, 3 afterwards.
        Call New SortX().ColumnSort_Double(rows, 3, 2, 0)
        Console.WriteLine("rows sorted by column 0: {0}, {1}, {2}", rows(0, 0), rows(1, 0), rows(2, 0))

        Dim text = "monitor"
        Dim crypt As New EncriptX()
        ' The text is rewritten in place: True encrypts, and the False call below decrypts the
        ' copy held in back.
        crypt.encrypt("key", text, True)
        Dim back = text
        crypt.encrypt("key", back, False)
        Console.WriteLine("encrypt then decrypt ""monitor"": " & back)
    End Sub
End Module

Imports System.ComponentModel

Partial Public Class FFTX
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region "*Registration"

    Property RegKey() As Long
        Get
            RegKey = M_RegKey
        End Get
        Set(ByVal Value As Long)
            M_RegKey = Value
            SaveSetting("WELVETO", "Ran2", "Number", CStr(M_RegKey))
        End Set
    End Property

    Public globalisign As Long
    Public M_RegKey As Long
    Dim registerok As Boolean
#End Region


    Private Sub FFTX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim errorhandler As Long
        registerok = registercheck(Me.DesignMode, errorhandler)
    End Sub


    Private Function setisign2(ByVal isign As Long) As Long
        globalisign = isign
        setisign2 = 0
    End Function

    Private Function rfft(ByRef data() As Double, ByVal ntemp As Long, ByVal isign As Long) As Long
        'rfft calculates the FFT of a single function whose Ntemp real values are stored in array data().  Ntemp must be a power of
        'Ntemp, either given as input (in which case globalisigm must be 2 or -2) or not (in which case globalisign is 1 or -1).
        'globalisign is -1 for the inverse transform.  rfft replaces the data in array data() be the complex discrete Fourier transform 
        'if globalisign=1, or by Ntemp times its inverse if globalisign=-1.   The real and imaginary part of the fuction FFT are stored in
        'data() in the form DATA = (REAL PART,IMAG PART, REAL PART2, IMAGPART 2 ...),and the imaginary part for the zero
        'Nyquist frequency in data(2).The array DAta() must be dimensioned at least Ntemp in the calling program.
        Dim wtemp, wr, wpr, wpi, wi, theta As Double
        Dim wrs, wis As Double
        Dim i1, i2, i3, i4 As Long
        Dim c1 As Double
        Dim c2 As Double
        Dim h1r, h1i, h2r, h2i As Double
        Dim i As Long
        Dim n As Long
        Dim np1 As Long
        c1 = 0.5
        If isign <> 0 Then
            globalisign = isign
        End If
        If globalisign = 2 Then
            f1c(data, CLng(ntemp / 2), 1)
            Exit Function
        End If
        If globalisign = -2 Then
            f1c(data, CLng(ntemp / 2), -1)
            Exit Function
        End If

        MsgBox("here")
        n = ntemp
        theta = System.Math.PI / (n / 2)
        MsgBox(theta)
        If globalisign = 1 Then
            c2 = -0.5
            f1c(data, CLng(n / 2), 1)
        Else

            c2 = 0.5
            theta = -theta
        End If
        wtemp = System.Math.Sin(0.5 * theta)
        wpr = -2.0# * wtemp * wtemp
        wpi = System.Math.Sin(theta)

        'dimension wpr,wpi
        wr = 1.0# + wpr
        wi = wpi
        np1 = n + 3
        For i = 2 To CLng(n / 4)
            i1 = i + i - 1
            i2 = i1 + 1
            i3 = np1 - i2
            i4 = i3 + 1
            wrs = wr
            wis = wi
            h1r = c1 * (data(CInt(i1)) + data(CInt(i3)))
            h1i = c1 * (data(CInt(i2)) - data(CInt(i4)))
            h2r = -c2 * (data(CInt(i2)) + data(CInt(i4)))
            h2i = c2 * (data(CInt(i1)) - data(CInt(i3)))
            data(CInt(i1)) = h1r + wrs * h2r - wis * h2i
            data(CInt(i2)) = h1i + wrs * h2i + wis * h2r
            data(CInt(i3)) = h1r - wrs * h2r + wis * h2i
            data(CInt(i4)) = -h1i + wrs * h2i + wis * h2r
            wtemp = wr
            wr = wr * wpr - wi * wpi + wr
            wi = wi * wpr + wtemp * wpi + wi
        Next i
        If globalisign = 1 Then
            h1r = data(1)
            data(1) = h1r + data(2)
            data(2) = h1r - data(2)
        Else
            h1r = data(1)
            data(1) = c1 * (h1r + data(2))
            data(2) = c1 * (h1r - data(2))
            f1c(data, CLng(n / 2), -1)
        End If
        'inverse
        rfft = 0
    End Function

    Private Function f1c(ByRef data1() As Double, ByVal nn As Long, ByVal isign As Long)
        Dim wtemp, wr, wpr, wpi, wi, theta As Double
        Dim tempr, tempi As Double
        Dim i, j, n, m, mmax, istep As Long
        Dim data(1) As Double
        ReDim data(nn * 2)
        n = nn * 2
        For i = 1 To n
            data(i) = data1(i - 1)
        Next i
        j = 1

        For i = 1 To n Step 2
            If j > i Then
                tempr = data(j)
                tempi = data(j + 1)
                data(j) = data(i)
                data(j + 1) = data(i + 1)
                data(i) = tempr
                data(i + 1) = tempi
            End If

            m = nn
            While m >= 2 And j > m
                j = j - m
                m = CLng(m / 2)
            End While
            j = j + m
        Next i

        mmax = 2
        While n > mmax
            istep = mmax * 2
            theta = 6.28318530717959 / (isign * mmax)
            wtemp = System.Math.Sin(0.5 * theta)

            wpr = -2.0# * wtemp * wtemp
            wpi = System.Math.Sin(theta)

            'dimension wpr,wpi
            wr = 1.0#
            wi = 0.0#
            For m = 1 To mmax Step 2
                For i = m To n Step istep
                    j = i + mmax
                    tempr = wr * data(j) - wi * data(j + 1)
                    tempi = wr * data(j + 1) + wi * data(j)
                    data(j) = data(i) - tempr 'in this step i is different from the one before
                    data(j + 1) = data(i + 1) - tempi
                    data(i) = data(i) + tempr
                    data(i + 1) = data(i + 1) + tempi
                Next i 'continue i loops until max
                wtemp = wr
                wr = wr * wpr - wi * wpi + wr
                wi = wi * wpr + wtemp * wpi + wi
            Next m
            mmax = istep
        End While

        For i = 1 To n
            data1(i - 1) = data(i)
        Next i

    End Function

    Private Function FFT2(ByRef Data() As Double, ByVal number_of_data As Long) As Long
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        If Window_Welch = True Then
            For i = 0 To number_of_data - 1
                Data(i * 2) = Data(i * 2) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
                Data(i * 2 + 1) = Data(i * 2 + 1) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
            Next i
        End If
        isign = setisign2(2)
        isign = 2
        dummy = rfft(Data, number_of_data * 2, isign)
        FFT2 = dummy
    End Function

    Public Function FFT(ByRef Data() As Double, ByVal number_of_data As Long) As Long
        'Data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        ' vectors are passed for FFt, data is defined as data(0 to 7)
        'first two elemnts form the first vector and so on. the imaginary part of the nyquit frequency is at data(1)
        'The number of data points (not the size of the array of course must be a power of 2.
        'Caller should make sure the reboundscheck flag is turned off (default is off). Caller should make sure no overflow or underflow of indices are exceeded
        'Caller should make sure that there is no memory leak.
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        On Error GoTo errorhandler
        registerok = registercheck(Me.DesignMode, dummy)
        If registerok = False And dummy <> 1 Then popupwarning(iseed)
        FFT = -1 'default error condition
        If Window_Welch = True Then
            For i = 0 To number_of_data - 1
                Data(i * 2) = Data(i * 2) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
                Data(i * 2 + 1) = Data(i * 2 + 1) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
            Next i
        End If

        isign = setisign2(2)
        isign = 2
        dummy = rfft(Data, number_of_data * 2, isign)

        FFT = dummy
errorhandler:
    End Function

    Public Function IFFT(ByRef Data() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for IFFT, data is defined as data(0 to 7)
        'First two elemtns form the first vector and so on. The imaginary part of Nyquist freq is at data(1)
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        isign = setisign2(-2)
        isign = -2
        dummy = rfft(Data, number_of_data * 2, isign)
        For i = 0 To number_of_data * 2 - 1
            Data(i) = Data(i) / number_of_data
        Next i
        IFFT = dummy
    End Function

    Private Function IFFT2(ByVal Data() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for IFFT, data is defined as data(0 to 7)
        'First two elemtns form the first vector and so on. The imaginary part of Nyquist freq is at data(1)
        Dim isign As Long
        Dim dummy As Long
        isign = setisign2(-2)
        isign = -2
        dummy = rfft(Data, number_of_data * 2, isign)
        IFFT2 = dummy
    End Function
    Public m_Window_Welch As Boolean
    Property Window_Welch() As Long
        Get
            Window_Welch = CLng(m_Window_Welch)
        End Get
        Set(ByVal Value As Long)
            m_Window_Welch = CBool(Value)
            ' when true, data are window using Welch function before FFT
        End Set
    End Property

    Private Function CFFT2(ByVal Datareal() As Double, ByVal Dataimaginary() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for FFt, data is defined as data(0 to 7)
        'first two elemnts form the first vector and so on. the imaginary part of the nyquit frequency is at data(1)
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        Dim Data(number_of_data * 2) As Double
        For i = 0 To number_of_data - 1
            Data(i * 2) = Datareal(i)
            Data(i * 2 + 1) = Dataimaginary(i)
            ' window the data
            If Window_Welch = True Then
                Data(i * 2) = Data(i * 2) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
                Data(i * 2 + 1) = Data(i * 2 + 1) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
            End If
        Next i
        isign = setisign2(2)
        isign = 2
        dummy = rfft(Data, number_of_data * 2, isign)
        For i = 0 To number_of_data - 1
            Datareal(i) = Data(i * 2)
            Dataimaginary(i) = Data(i * 2 + 1)
        Next i
        CFFT2 = dummy
    End Function

    Public Function CFFT(ByRef Datareal() As Double, ByRef Dataimaginary() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for FFt, data is defined as data(0 to 7)
        'first two elemnts form the first vector and so on. the imaginary part of the nyquit frequency is at data(1)
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long

        Dim Data(0 To CInt(2 * number_of_data + 10)) As Double
        On Error GoTo errorhandler
        registerok = registercheck(Me.DesignMode, dummy)
        If registerok = False And dummy <> 1 Then popupwarning(iseed)

        CFFT = -1 'default return
        For i = 0 To number_of_data - 1
            Data(i * 2) = Datareal(i)
            Data(i * 2 + 1) = Dataimaginary(i)
            ' window the data
            If Window_Welch = True Then
                Data(i * 2) = Data(i * 2) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
                Data(i * 2 + 1) = Data(i * 2 + 1) * (1.0 - ((i - (0.5 * (number_of_data - 1))) / (0.5 * (number_of_data - 1))) ^ 2)
            End If
        Next i
        isign = setisign2(2)
        isign = 2
        dummy = rfft(Data, number_of_data * 2, isign)
        For i = 0 To number_of_data - 1
            Datareal(i) = Data(i * 2)
            Dataimaginary(i) = Data(i * 2 + 1)
        Next i
        CFFT = dummy

errorhandler:

    End Function


    Public Function ICFFT(ByRef Datareal() As Double, ByRef Dataimaginary() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for ICFFt, data is defined as data(0 to 7)
        'first two elemets form the first vector and so on. the imaginary part of the nyquit at data(1)
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        Dim Data(0 To CInt(2 * number_of_data + 10)) As Double
        For i = 0 To number_of_data - 1
            Data(i * 2) = Datareal(i)
            Data(i * 2 + 1) = Dataimaginary(i)
        Next i
        isign = setisign2(-2)
        isign = -2
        dummy = rfft(Data, number_of_data * 2, isign)
        For i = 0 To number_of_data - 1
            Datareal(i) = Data(i * 2) / number_of_data
            Dataimaginary(i) = Data(i * 2 + 1) / number_of_data
        Next i
        ICFFT = dummy

    End Function

    Private Function ICFFT2(ByRef Datareal() As Double, ByRef Dataimaginary() As Double, ByVal number_of_data As Long) As Long
        'data must be a complex array with length =2*number_of_data(i.e the array data (# of elements=2*# of vectors) where number_of_data is the length) Example if 2
        'egvectors are passed for ICFFt, data is defined as data(0 to 7)
        'first two elemets form the first vector and so on. the imaginary part of the nyquit at data(1)
        Dim i As Long
        Dim isign As Long
        Dim dummy As Long
        Dim Data(number_of_data * 2) As Double
        For i = 0 To number_of_data - 1
            Data(i * 2) = Datareal(i)
            Data(i * 2 + 1) = Dataimaginary(i)
        Next i
        isign = setisign2(-2)
        isign = -2
        dummy = rfft(Data, number_of_data * 2, isign)
        For i = 0 To number_of_data - 1
            Datareal(i) = Data(i * 2) / number_of_data
            Dataimaginary(i) = Data(i * 2 + 1) / number_of_data
        Next i
        ICFFT2 = dummy

    End Function
End Class

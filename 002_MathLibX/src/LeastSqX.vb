Option Strict Off
Option Explicit On

Imports System.Math
''' <summary>
''' Windows Forms control that fits polynomials by least squares. It checks the stored registration
''' key when loaded and again at the start of every FitData call.
''' </summary>
Public Class LeastSqX

    Private registerok As Boolean
    Public M_RegKey As Long
    Private Sub LeastSqX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The literal 0 is passed to the ByRef delta, so any value registercheck writes back is
        ' discarded here.
        registerok = registercheck(Me.DesignMode, 0)
    End Sub
    '+++++++++++++++++++++++++++++++++++++++
    Public Property RegKey() As Long
        Get
            RegKey = M_RegKey
        End Get
        Set(ByVal Value As Long)
            M_RegKey = Value
            ' Stores the key under the Ran2 setting, which registercheck reads on its next check.
            ' Get returns only the field, not the stored setting.
            SaveSetting("WELVETO", "Ran2", "Number", CStr(M_RegKey))
        End Set
    End Property

    Private Sub swap(ByRef a As Object, ByRef b As Object)
        Dim c As Object
        c = a
        a = b
        b = c
    End Sub

    ''' <summary>
    ''' Evaluates co(0) + co(1)*x1 + ... + co(numco-1)*x1^(numco-1). For example, co = {1, 2, 3} at
    ''' x1 = 2 gives 1 + 4 + 12 = 17. Its signature matches userfundel so it can be passed to
    ''' FitData.
    ''' </summary>
    Private Function polynomial(ByVal x1 As Double, ByVal co() As Double, ByVal numco As Long) As Double
        Dim j As Long
        Dim total As Double = 0
        For j = 0 To numco - 1
            total = total + co(j) * x1 ^ j
            'generate the polynomial value y1 at x1
        Next j
        polynomial = total
    End Function

    ''' <summary>
    ''' Fits numco coefficients in ascending powers to the first numpoints points with every weight
    ''' 1. co must hold at least numco elements. Returns the FitData cycle count, or -1 on any
    ''' runtime error.
    ''' </summary>
    Public Function polyfit(ByVal numpoints As Long, ByVal numco As Long, ByRef xd() As Double, ByRef yd() As Double, ByRef co() As Double, ByRef stdev As Double) As Long
        '  Given a set of input points this routine fits
        '  a least squares full parameter polynomial curve of
        '  the form   y = Sum (cx**x)
        '     the caller must allocate memory for co() as
        '     double co(1:numco)               co() will be a double number
        '  return codes:
        ' >0  number of iterations report
        '  -1  bailout (error)
        '
        Dim j As Long
        Dim sigd() As Double
        Dim P(,) As Double
        Dim delta As Double
        ' FitData redims P again, so this size is not kept.
        ReDim P(numco, numco)            ' the number of variables squared, numco**2
        ' ReDim takes an upper bound, so this has numpoints + 1 elements; only 0 to numpoints - 1
        ' are used.
        ReDim sigd(numpoints)           ' one col vector sigd(1:N) a dimension per equation
        On Error GoTo polyfiterror
        For j = 0 To numpoints - 1
            sigd(j) = 1
        Next j
        'initialize the weighting to 1 for all constants
        For j = 0 To numco - 1
            ' Every fit starts from all-zero coefficients, so values the caller left in co are
            ' discarded.
            co(j) = 0#
        Next j
        ' delta receives the weighted sum of squared residuals and is not passed back to the
        ' caller.
        polyfit = FitData(numpoints, numco, xd, yd, sigd, AddressOf polynomial, co, P, delta, stdev)
        'Call FitData
        'Calculate the Chi-Square fit (not using chi, using sum of squares)
        Exit Function
polyfiterror:
        ' Reached on any error, for example xd or yd shorter than numpoints. co may already hold
        ' partly updated values.
        polyfit = -1


    End Function

    ''' <summary>
    ''' Iterative least squares fit of userfunc. Derivatives come from central differences and the
    ''' normal equations are solved each cycle. On return co holds the fit, ChiSq the sum of ((yd -
    ''' f)/sigd)^2, P the last inverted normal matrix and stdev the residual standard deviation.
    ''' Returns the cycle count, or -1 on error.
    ''' </summary>
    Public Function FitData(ByVal numpoints As Long, ByVal numco As Long, ByRef xd() As Double, ByRef yd() As Double, ByRef sigd() As Double, ByVal userfunc As userfundel, ByRef co() As Double, ByRef P(,) As Double, ByRef ChiSq As Double, ByRef stdev As Double) As Long
        '     FitData implements the Levenberg-Marquardt method
        Dim j, k, co_index, cycles, seed As Long               'counters
        Dim alamda, wt, Att, ChiSq2 As Double  ' variables
        Dim tempfunc, oldfunc, delta As Double
        Dim Alpha(,) As Double
        Dim Beta(,) As Double
        Dim DCo(,) As Double
        Dim CurrentCo() As Double
        Dim TempCo() As Double
        Dim Matrix1(,) As Double
        Dim Matrix2(,) As Double
        Dim BestGuess As Double
        Dim GoodStep As Boolean
        ReDim CurrentCo(numco)
        ReDim TempCo(numco)
        ' Jacobian: one row per point, one column per coefficient.
        ReDim Matrix1(numpoints, numco)
        ReDim DCo(numco, 1)
        ReDim Beta(numpoints, 0)
        ' Any contents the caller passed in P are discarded here.
        ReDim P(numco, numco)    ' this is set to zero on entry
        ReDim Alpha(numco, numco)  ' temp
        ReDim Matrix2(numpoints, 0 To 0) ' a column vector
        '
        On Error GoTo fitdataerror
        ' seed is written only when the stored key does not verify. Otherwise it keeps its initial
        ' 0.
        registerok = registercheck(Me.DesignMode, seed)
        ' The warning is skipped when registered, or when registercheck reported an offset of 2.
        If Not (registerok) And Not (seed = 2) Then
            popupwarning(iseed)
        End If
        ' Stays True only while every second difference below is within 1e-14, that is, while the
        ' model is linear in each coefficient. It is never set back to True once cleared.
        GoodStep = True
        BestGuess = 0#
        wt = 0.000001   ' difference step relative to each coefficient
        '
        '
        ' move the constants to a place where i can changed them
        For j = 0 To numco - 1
            DCo(j, 0) = co(j)    'starting guess for Overdamped method
            P(j, j) = 10.0#      'starting alpha diagional for overdamped method
        Next j
        '
        ' establish default value if sig is not given
        For j = 0 To numpoints - 1
            ' A zero or negative weight would divide by zero or flip a residual's sign, so it
            ' becomes 1. This writes into the caller's sigd array.
            If sigd(j) <= 0# Then sigd(j) = 1.0#
            Matrix2(j, 0) = yd(j)          ' save a yd into a column
        Next j
        '
        ' Overdamped method
        '
        cycles = 1   ' first pass is overdamped
        ' do until it gets better -- get's better when ChiSq(new) < ChiSq(old)
        '
        '     Calculate               i=1 to total datapoints
        '       AMatrix(i,j)         Beta(i,j) = yd(i)-yfunc(x(i))/sigd(i)         (x - x1)^exp
        '       AMatrix(i,k)         Alpha(j,k)=W*AMatrix(i,j)*AMatrix(i,k)
        '   or  AMatrix(i,j)         Matrix1(j,i)=W*AMatrix(i,j)
        '       AMatrix(i,k)         Alpha(j,k)=Matrix1(j,i)*AMatrix(i,k)
        '     Alpha() is the covariance matrix
        '       AMatrix See theory, Essientialy the transpose of the initial vector
        '           yd-yfunc(x)/Xi       X=((x-x1)^ej)/Xi
        '       Alpha(e,j)=transpose(X(e,i))*X(i,j)
        '
        Do While 1
            '
            'Set Alpha to overdamped method
            '
            alamda = 10 / cycles    'overdamped method
            ' The step ends up divided by alamda, so cycle 1 takes a tenth of the undamped step
            ' and cycle 2 a fifth. From cycle 11 on the factor is held at 1.
            If alamda < 1 Then
                alamda = 1
            End If
            '
            ' Calculate delta(Co(j)) for each coordinate Co(j)
            ' Col Vector CurrentCo() contains a dimension for every coordinate Co(j)
            ' Col vector TempCo() contains a dimension for every coordinate Co(j)
            '  There is a TempCo() vector for every coordinate
            '   Calculate Beta[i][1]   (finding the slope for every coordinate)
            '   Calculate AMatrix(i,J) (Essentially X(i,j))
            '   Calculate Alpha(j,k)   (Essentially X(e,i)*X(i,j))
            '
            For j = 0 To numpoints - 1
                For co_index = 0 To numco - 1
                    ' Both perturbed copies are reset for every point so that only one coefficient
                    ' differs from co at a time.
                    CurrentCo(co_index) = co(co_index)
                    TempCo(co_index) = co(co_index)
                Next co_index
                ' The weighted residual for this point becomes the right-hand side used for Beta.
                Matrix2(j, 0) = (yd(j) - userfunc(xd(j), co, numco)) / sigd(j)
                For co_index = 0 To numco - 1
                    tempfunc = Abs(wt * co(co_index))         'set tempfunc to some default number
                    ' Floor on the half step h, so a zero coefficient still gets a non-zero
                    ' difference.
                    If tempfunc < 0.00000000001 Then
                        tempfunc = 0.00000000001
                    End If
                    CurrentCo(co_index) = co(co_index) + tempfunc
                    TempCo(co_index) = co(co_index) - tempfunc
                    '
                    ' Fprime(Xs)=1/h[f(X+h)-f(x)]
                    ' 
                    Att = userfunc(xd(j), CurrentCo, numco)
                    oldfunc = userfunc(xd(j), TempCo, numco)
                    If GoodStep Then
                        delta = userfunc(xd(j), co, numco)
                        ' This is f(c+h) - 2f(c) + f(c-h). Anything beyond 1e-14 means the model
                        ' is not linear in this coefficient, and damping is then kept for the rest
                        ' of the fit.
                        If Abs((Att - delta) - (delta - oldfunc)) > 0.00000000000001 Then
                            GoodStep = False
                        End If
                    End If
                    ' Central difference (f(c+h) - f(c-h)) / (2h), weighted by sigd and scaled by
                    ' alamda.
                    Matrix1(j, co_index) = (Att - oldfunc) * alamda / (sigd(j) * 2 * tempfunc)
                    CurrentCo(co_index) = co(co_index)
                    TempCo(co_index) = co(co_index)
                Next co_index
            Next j
            ' For a model linear in its coefficients the scaling is removed, so the full step is
            ' taken.
            If GoodStep Then  ' divide the step back one
                For j = 0 To numpoints - 1
                    For co_index = 0 To numco - 1
                        Matrix1(j, co_index) = Matrix1(j, co_index) / alamda

                    Next co_index
                Next j
                alamda = 1
            End If
            '
            '          Calc Alpha
            '          Calc Beta(j)    
            '  Multiply [numpoints][numco]*[numco][numpoints]
            '  Multiply [numcol][numpoints][numpoints][numco]
            '
            Call Multiply_Matrix(Matrix1, Matrix1, Alpha, numco, numpoints, numco, True, False)
            ' Invert_Matrix works through a 20 by 20 array, so numco above 20 raises an error and
            ' FitData returns -1.
            If Invert_Matrix(Alpha, numco) <> 0 Then GoTo fitdataerror
            ' Beta = transpose(J) times the weighted residuals, one entry per coefficient.
            Call Multiply_Matrix(Matrix1, Matrix2, Beta, numco, numpoints, 1, True, False)
            '
            '
            ' DCo contains delta(Co)
            '
            Call Multiply_Matrix(Alpha, Beta, DCo, numco, numco, 1, False, False)
            ' Despite its name, ChiSq2 is the sum of the absolute coefficient changes. It is the
            ' convergence measure, not a chi-square.
            ChiSq2 = 0
            For j = 0 To numco - 1
                co(j) = co(j) + DCo(j, 0)
                ChiSq2 = ChiSq2 + Abs(DCo(j, 0))
            Next j
            'marquardt test
            If cycles > 2 And GoodStep = True Then
                If BestGuess < ChiSq2 Then
                    Exit Do
                End If
            End If
            If cycles > 4 And GoodStep = False Then
                If BestGuess < ChiSq2 Then
                    Exit Do
                End If
            End If
            'Best guess test
            BestGuess = ChiSq2
            ' Converged when the total change in all coefficients is below 1e-13.
            If ChiSq2 < 0.0000000000001 Then  ' expected difference of datapoints
                Exit Do
                ' make sure that **normally* the step is a good step ChiSq(next) < ChiSq(Current)
                ' or expected difference has been reached.
            End If
            cycles = cycles + 1

            ' The cap leaves cycles at 301, which is the value returned.
            If cycles > 300 Then  '300 cycles with overdamped method
                Exit Do
            End If
        Loop
        stdev = 0.0#
        ChiSq = 0
        For j = 0 To numpoints - 1
            ChiSq = ChiSq + (((yd(j) - userfunc(xd(j), co, numco)) / sigd(j)) ^ 2)
            stdev = stdev + (yd(j) - userfunc(xd(j), co, numco)) ^ 2
        Next j
        For j = 0 To numco - 1
            For k = 0 To numco - 1
                ' P receives the last inverted Alpha. While damping is still active that inverse
                ' is divided by alamda squared.
                P(j, k) = Alpha(j, k)
            Next k
        Next j
        ' For example, 5 points, 2 coefficients and a squared-residual sum of 0.3 give sqrt(0.3 /
        ' 3), about 0.316. With no degrees of freedom left, stdev is 0.
        If numco < numpoints Then
            stdev = Sqrt(stdev / (numpoints - numco))
        Else
            stdev = 0.0#
        End If
        FitData = cycles

        Exit Function
fitdataerror:
        ' co may hold values from an unfinished cycle.
        FitData = -1
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function Add_Matrix(ByRef x As Double(,), ByRef y As Double(,), ByRef Z As Double(,), ByVal M As Long, ByVal n As Long, ByVal transposex As Boolean, ByVal transposey As Boolean) As Long
        ' this routine adds x(m by n),y(m by n) Z(m by n)
        Dim i, j As Long
        ' Z = op(x) + op(y), M by n. A True flag reads that operand with its indices swapped.
        For i = 0 To M - 1
            For j = 0 To n - 1
                If transposex = True And transposey = True Then
                    Z(i, j) = x(j, i) + y(j, i)
                ElseIf transposex = False And transposey = True Then
                    Z(i, j) = x(i, j) + y(j, i)
                ElseIf transposex = True And transposey = False Then
                    Z(i, j) = x(j, i) + y(i, j)
                ElseIf transposex = False And transposey = False Then
                    Z(i, j) = x(i, j) + y(i, j)
                End If
            Next j
        Next i
    End Function

    ''' <summary>
    ''' Z = op(x) times op(y): M by O, with inner size n. A True flag reads x as n by M, or y as O
    ''' by n. Z must be a different array from x and y, because each Z(i,j) is cleared before its
    ''' sum.
    ''' </summary>
    Private Function Multiply_Matrix(ByRef x As Double(,), ByRef y As Double(,), ByRef Z As Double(,), ByVal M As Long, ByVal n As Long, ByVal O As Long, ByVal transposex As Boolean, ByVal transposey As Boolean) As Long
        'this routine will multiply 2 matrixes x and y and returns the matrix Z
        ' x = M rows by n cols
        ' y = n rows by O cols
        ' z = M rows by O cols
        Dim i, j, k As Long
        For i = 0 To M - 1
            For j = 0 To O - 1
                Z(i, j) = 0
                For k = 0 To n - 1
                    If transposex = True And transposey = True Then
                        Z(i, j) = Z(i, j) + x(k, i) * y(j, k)
                    ElseIf transposex = False And transposey = True Then
                        Z(i, j) = Z(i, j) + x(i, k) * y(j, k)
                    ElseIf transposex = True And transposey = False Then
                        Z(i, j) = Z(i, j) + x(k, i) * y(k, j)
                    ElseIf transposex = False And transposey = False Then
                        Z(i, j) = Z(i, j) + x(i, k) * y(k, j)
                    End If
                Next k
            Next j
        Next i
    End Function

    ''' <summary>
    ''' Inverts the M by M matrix A in place through a 20 by 20 copy, so M may be at most 20.
    ''' </summary>
    Private Function Invert_Matrix(ByRef A As Double(,), ByVal M As Long) As Long
        'matrix must be square
        Dim temp(19, 19) As Double
        Dim i, j As Long
        Dim cols As Long
        ' just a way to save the matixes A and B
        ReDim temp(19, 19)      ' reset the array size
        For i = 0 To M - 1
            For j = 0 To M - 1
                temp(i, j) = A(i, j)
            Next j
        Next i
        cols = M
        ' Arrays are reference types, so matrix_invert writes the inverse into temp even though
        ' covar is declared ByVal.
        Invert_Matrix = matrix_invert(temp, cols)

        'this should restore things in case of an error
        For i = 0 To M - 1
            For j = 0 To M - 1
                A(i, j) = temp(i, j)
            Next j
        Next i

    End Function

    Private Function matrix_invert(ByVal covar(,) As Double, ByVal mfit As Long) As Long
        ' covert a square matrix to an inverted square matrix
        ' covar() is the input square array to create, which includes
        'the diagnols being recalculated, the other coef = 0.0
        'mfit is the size of the array
        Dim k, i, j As Long
        Dim b(,) As Double
        Dim temp(,) As Double

        ReDim temp(mfit, 1)
        ReDim b(mfit, mfit)

        ' assign the covariance matrix to a temporary array a(,)
        For i = 1 To mfit
            For j = 1 To mfit
                ' gj indexes from 1, hence the shift by one.
                b(i, j) = covar(i - 1, j - 1)
            Next j
        Next i
        'establish b as the unit vector to call Gauss Jordan elimination
        For i = 1 To mfit
            ' gj is called with m = 0, so this right-hand side is never read.
            temp(i, 1) = 1.0#
        Next i
        ' The covariance is the b matrix in back solving and is not calculated here
        k = gj(b, mfit, temp, 0)
        ' After gaus jorden elimination the swapping of columns sorts the matrix b(covariance matrix)
        ' inverted covariance matrix will have It's diag = 1/diag of covariance matrix,
        ' all other elements are switched so that the variance is shifted
        For i = 1 To mfit
            For j = 1 To mfit
                covar(i - 1, j - 1) = b(i, j)
            Next j
        Next i
        matrix_invert = k
    End Function
    ''' <summary>
    ''' Z = op(x) - op(y), using the same transpose convention as Add_Matrix.
    ''' </summary>
    Private Function Subtract_Matrix(ByRef x As Double(,), ByRef y As Double(,), ByRef Z As Double(,), ByVal M As Long, ByVal n As Long, ByVal transposex As Boolean, ByVal transposey As Boolean) As Long
        'This routine will subtract to matrix's resulting in matrix Z
        Dim i, j As Long
        For i = 0 To M - 1
            For j = 0 To n - 1
                If transposex = True And transposey = True Then
                    Z(i, j) = x(j, i) - y(j, i)
                ElseIf transposex = False And transposey = True Then
                    Z(i, j) = x(i, j) - y(j, i)
                ElseIf transposex = True And transposey = False Then
                    Z(i, j) = x(j, i) - y(i, j)
                ElseIf transposex = False And transposey = False Then
                    Z(i, j) = x(i, j) - y(i, j)
                End If
            Next j
        Next i
    End Function

    ''' <summary>
    ''' Gauss-Jordan elimination with full pivoting on a(1..n, 1..n) and b(1..n, 1..m), replacing a
    ''' with its inverse. Returns -1 when a column is chosen as pivot twice, -2 on a zero pivot,
    ''' otherwise 0.
    ''' </summary>
    Private Function gj(ByVal a As Double(,), ByVal n As Long, ByVal b As Double(,), ByVal m As Long) As Long
        'FUNCTION gj(a, n, b, m)
        'gj = Gauss Jordan Elimination (singular)
        'Return -2 for singular matrix
        '       -1 if n>N or m>M (no solution)
        ' INPUT
        ' a(n,n) are stored in a
        ' b(n,m) are stored in b
        '
        '       n      size of square matrix  nxn
        '       m      the number of solution vectors that exist
        '
        '                             [x11 x12 ... x1m]
        'x=[x1,x2,...,xm] solutions x=[x21 x22 ... x2m]  the solution for the mth set of equation
        'alla(,k)=bb(,k)                 .    .        .
        '                               .    .        .
        '                             [xn1 xn2 ... xnm]
        'Note b could be an identity matrix I(j,k), if only the inverse of the matrix is desired
        '
        ' ON OUTPUT
        '       a is replaced by the inverse.
        '          if a is a diagional of numbers the off diagional is zero
        '          the diag of a is then 1/diagional
        ' b is the b vector for back substitution
        ' 

        Dim i, icol, irow As Long
        Dim j, k, l, ll As Long
        Dim big As Double
        Dim dum As Double
        Dim pivinv As Double
        Dim ipiv(), irosub(), icolsub() As Long
        ' Counts how many times each column has been chosen as the pivot.
        ReDim ipiv(n)
        ReDim irosub(1)
        ReDim icolsub(1)
        ReDim irosub(n)
        ReDim icolsub(n)
        '
        '
        '

        For j = 1 To n
            ipiv(j) = 0
        Next j
        For i = 1 To n
            big = 0.0#
            'finds the largest value a(j,k) in the unused rows and cols
            For j = 1 To n
                If ipiv(j) <> 1 Then ' current row not used yet
                    For k = 1 To n
                        If ipiv(k) = 0 Then
                            ' Because big starts at 0 and the test is >=, an all-zero block still
                            ' selects a pivot. The zero test below then catches it.
                            If Abs(a(j, k)) >= big Then
                                big = (Abs(a(j, k)))
                                irow = j
                                icol = k
                            End If
                        ElseIf (ipiv(k) > 1) Then
                            gj = -1
                            Exit Function
                            ' the pivots below would make A(k,k) = 0 giving a singular matrix
                        End If
                    Next k
                End If
            Next j
            ipiv(icol) = ipiv(icol) + 1
            'interchange rows of A and b vector if they are not the same
            If irow <> icol Then
                For l = 1 To n
                    swap(a(irow, l), a(icol, l))
                Next l
                For l = 1 To m
                    swap(b(irow, l), b(icol, l))
                Next l
            End If
            ' Recorded so the column interchanges can be undone at the end.
            irosub(i) = irow
            icolsub(i) = icol
            ' this next one is the A(i,i) to set the diagional to one
            ' to make [A][x]=b to [I][x]=bb
            If a(icol, icol) = 0.0# Then
                gj = -2
                Exit Function
                ' the second a(icol,icol)=0.  this means that the next pivot is not retrievable
            End If
            'set the diagional to 1
            pivinv = 1 / a(icol, icol)
            ' Setting 1 before scaling the row leaves pivinv in this position, which is the
            ' inverse's entry for the in-place inversion.
            a(icol, icol) = 1
            'Pivinv is applied to the row to turn the diag into 1
            For l = 1 To n
                a(icol, l) = a(icol, l) * pivinv
            Next l
            For l = 1 To m
                b(icol, l) = b(icol, l) * pivinv
            Next l
            For ll = 1 To n
                If ll <> icol Then
                    dum = a(ll, icol)
                    ' Zeroed before the row update so this element ends up holding -dum * pivinv.
                    a(ll, icol) = 0.0
                    For l = 1 To n
                        a(ll, l) = a(ll, l) - a(icol, l) * dum
                    Next l
                    For l = 1 To m
                        b(ll, l) = b(ll, l) - b(icol, l) * dum
                    Next l
                End If
            Next ll
        Next i
        ' this section unscrambles [I][x]=[bb] after proper pivoting so that
        '[I][x] will equal [bb] multiplying [a] by the identity matrix to solve for [x]=[bb]
        ' [x]=[invert(a)][b](original)=[bb]
        For l = n To 1 Step -1
            If irosub(l) <> icolsub(l) Then
                For k = 1 To n
                    swap(a(k, irosub(l)), a(k, icolsub(l)))
                Next k
            End If
        Next l
    End Function

    ''' <summary>
    ''' Model signature for FitData: the value at x1 using the first numco coefficients.
    ''' </summary>
    Public Delegate Function userfundel(ByVal x1 As Double, ByVal co() As Double, ByVal numco As Long) As Double
End Class

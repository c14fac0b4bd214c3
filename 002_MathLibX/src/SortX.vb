' A Windows Forms user control that sorts numeric data in place: two-dimensional arrays by the
' values in one column, and one-dimensional arrays by value, for Double, Single, Long and Integer
' elements. Each sort copies its keys into a 1-based vector and passes it to the matching
' IndexSort routine. That routine returns, in a separate 1-based index array, the key positions in
' ascending order. The caller then rebuilds the data from a saved copy, forwards or backwards
' depending on the shared SortOrder property. Every routine with an error handler returns 1 on
' success and -1 when a runtime error occurs.
Option Strict Off
Option Explicit On

Partial Public Class SortX
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Backing field for SortOrder. It is public, so callers can also set it directly. A value of 1
    ''' makes every sort routine write its result in descending order; any other value, including
    ''' the default 0, gives ascending order.
    ''' </summary>
    Public m_SortOrder As Long
    ''' <summary>
    ''' Backing field for the is_c_code property; it is public, so it can be set without going
    ''' through the property.
    ''' </summary>
    Public is_cpp As Boolean

    ''' <summary>
    ''' Calls the UserControl constructor first, then InitializeComponent to build the
    ''' designer-defined parts of the control.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub SortX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Precondition: Data holds rows 0..numrows-1 and columns 0..numcol-1, and SortCol is a valid
    ''' column index. Whole rows move together, so each row keeps its values. A bad SortCol or
    ''' too-large numrows raises an index error, which the handler turns into -1.
    ''' </summary>
    Private Function ColumnSort_Double2(ByRef Data(,) As Double, numrows As Long, numcol As Long, SortCol As Long) As Long
        ' sort rows of data on column given by *SortCol
        On Error GoTo errorhandler

        Dim i As Long
        Dim col As Long
        Dim IndxArray() As Long
        Dim Vector() As Double
        Dim Temp(,) As Double

        ' Temp gets upper bounds numrows and numcol, one more than the data uses in each
        ' dimension. Element row numrows and column numcol simply stay zero.
        ReDim Temp(numrows, numcol)

        ' IndxArray and Vector are used 1-based (elements 1..numrows); element 0 is never read.
        ReDim IndxArray(numrows)
        ReDim Vector(numrows)

        If (numcol > 0) Then
            ReDim Temp(numrows, numcol)
        End If

        ' Example: if column SortCol holds 3, 1, 2 in rows 0, 1, 2, then Vector(1..3) becomes 3,
        ' 1, 2. Every row is also saved to Temp so Data can be overwritten safely.
        For i = 0 To numrows - 1
            Vector(i + 1) = Data(i, SortCol)
            For col = 0 To numcol - 1
                Temp(i, col) = Data(i, col)
            Next col
        Next i

        ' Leaves Vector unchanged and fills IndxArray(1..numrows) with 1-based Vector positions in
        ' ascending key order. For keys 3, 1, 2 that is 2, 3, 1.
        IndexSortDbl(Vector, numrows, IndxArray)

        ' Descending fills Data from its last row upward. With IndxArray 2, 3, 1, row 2 gets Temp
        ' row 1 (key 1), row 1 gets Temp row 2 (key 2), and row 0 gets Temp row 0 (key 3).
        If SortOrder = 1 Then
            ' reverse order
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    ' Subtracting 1 turns the 1-based key position back into the 0-based Temp row
                    ' it was copied from.
                    Data(numrows - 1 - i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        Else
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    ' Ascending order: output row i is the saved row holding the (i+1)-th smallest
                    ' key.
                    Data(i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        End If

        ' If a runtime error occurs in the write-back loops, Data may already be partly rewritten
        ' when -1 is returned.
        ColumnSort_Double2 = 1
        Exit Function

        'Check for Errors.
errorhandler:
        ColumnSort_Double2 = -1
    End Function

    ''' <summary>
    ''' Public double-precision column sort, with the same steps as ColumnSort_Double2. When numcol
    ''' is 0, the column loops do no work, Data is left as it was, and the result is still 1.
    ''' </summary>
    Public Function ColumnSort_Double(ByRef Data(,) As Double, numrows As Long, numcol As Long, SortCol As Long) As Long
        ' sort rows of data on column given by *SortCol
        On Error GoTo errorhandler

        Dim i As Long
        Dim col As Long
        Dim IndxArray() As Long
        Dim Vector() As Double
        Dim Temp(,) As Double

        ' Temp's extra row and column of capacity stay unused; only rows 0..numrows-1 and columns
        ' 0..numcol-1 are written.
        ReDim Temp(numrows, numcol)

        ReDim IndxArray(numrows)
        ReDim Vector(numrows)


        ' The key for 0-based row i goes to slot i+1, because the index sort works on positions
        ' 1..numrows.
        For i = 0 To numrows - 1
            Vector(i + 1) = Data(i, SortCol)
            For col = 0 To numcol - 1
                Temp(i, col) = Data(i, col)
            Next col
        Next i

        ' Equal keys keep their original relative order, because the index sort's insertion step
        ' stops at an element less than or equal to the one being placed.
        IndexSortDbl(Vector, numrows, IndxArray)

        ' Reads the SortOrder property, so the order is whatever the control holds at call time.
        If SortOrder = 1 Then
            ' reverse order
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(numrows - 1 - i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        Else
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        End If

        ' Return codes: 1 after a full write-back, -1 from the error handler.
        ColumnSort_Double = 1
        Exit Function

        'Check for Errors.
errorhandler:
        ColumnSort_Double = -1
    End Function

    ''' <summary>
    ''' Single-precision version of the column sort. It works the same way, with keys compared as
    ''' Single.
    ''' </summary>
    Private Function ColumnSort_Single2(ByRef Data(,) As Single, numrows As Long, numcol As Long, SortCol As Long) As Long
        ' sort rows of data on column given by *SortCol
        On Error GoTo errorhandler

        Dim i As Long
        Dim col As Long
        Dim IndxArray() As Long
        Dim Vector() As Single
        Dim Temp(,) As Single

        ReDim Temp(numrows, numcol)

        ReDim IndxArray(numrows)
        ReDim Vector(numrows)


        If (numcol > 0) Then
            ReDim Temp(numrows, numcol)
        End If

        For i = 0 To numrows - 1
            Vector(i + 1) = Data(i, SortCol)
            For col = 0 To numcol - 1
                Temp(i, col) = Data(i, col)
            Next col
        Next i

        ' IndxArray receives 1-based positions into Vector, hence the -1 when rows are read from
        ' Temp below.
        IndexSortSng(Vector, numrows, IndxArray)

        If SortOrder = 1 Then
            ' reverse order
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(numrows - 1 - i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        Else
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        End If

        ColumnSort_Single2 = 1
        Exit Function

        'Check for Errors.
errorhandler:
        ColumnSort_Single2 = -1
    End Function

    ''' <summary>
    ''' Column sort for Long data (64-bit in Visual Basic .NET). Rows are ordered by the Long values
    ''' in SortCol.
    ''' </summary>
    Private Function ColumnSort_Long2(ByRef Data(,) As Long, numrows As Long, numcol As Long, SortCol As Long) As Long

        On Error GoTo errorhandler

        Dim i As Long
        Dim col As Long
        Dim IndxArray() As Long
        Dim Vector() As Long
        Dim Temp(,) As Long

        ReDim IndxArray(numrows)
        ReDim Vector(numrows)

        ReDim Temp(numrows, numcol)
        ReDim IndxArray(numrows)
        ReDim Vector(numrows)

        If (numcol > 0) Then
            ReDim Temp(numrows, numcol)
        End If

        For i = 0 To numrows - 1
            Vector(i + 1) = Data(i, SortCol)
            For col = 0 To numcol - 1
                Temp(i, col) = Data(i, col)
            Next col
        Next i

        ' Keys are compared as Long, so there is no rounding in the comparisons.
        IndexSortLong(Vector, numrows, IndxArray)

        If SortOrder = 1 Then
            ' reverse order
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(numrows - 1 - i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        Else
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        End If

        ColumnSort_Long2 = 1
        Exit Function

        'Check for Errors.
errorhandler:
        ColumnSort_Long2 = -1
    End Function
    ''' <summary>
    ''' Column sort for Integer (32-bit) data, with keys compared as Integer.
    ''' </summary>
    Private Function ColumnSort_Integer2(ByRef Data(,) As Integer, numrows As Long, numcol As Long, SortCol As Long) As Long
        ' sort rows of data on column given by *SortCol
        On Error GoTo errorhandler

        Dim i As Long
        Dim col As Long
        Dim IndxArray() As Long
        Dim Vector() As Integer
        Dim Temp(,) As Integer


        ReDim IndxArray(numrows)
        ReDim Vector(numrows)

        ReDim IndxArray(numrows)
        ReDim Vector(numrows)
        ReDim Temp(numrows, numcol)

        If (numcol > 0) Then
            ReDim Temp(numrows, numcol)
        End If

        For i = 0 To numrows - 1
            Vector(i + 1) = Data(i, SortCol)
            For col = 0 To numcol - 1
                Temp(i, col) = Data(i, col)
            Next col
        Next i

        ' Same 1-based index result as the other column sorts; the write-back below subtracts 1 to
        ' reach the Temp row.
        IndexSortInt(Vector, numrows, IndxArray)

        If SortOrder = 1 Then
            ' reverse order
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(numrows - 1 - i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        Else
            For i = 0 To numrows - 1
                For col = 0 To numcol - 1
                    Data(i, col) = Temp((IndxArray(i + 1) - 1), col)
                Next col
            Next i
        End If

        ColumnSort_Integer2 = 1
        Exit Function

        'Check for Errors.
errorhandler:
        ColumnSort_Integer2 = -1
    End Function

    ''' <summary>
    ''' Sorts Data(0..num-1) in place and returns 1, or -1 on error. No return type is declared, so
    ''' the result is an Object. The loop counter is an Integer and num - 1 goes through CInt, so
    ''' num beyond the Integer range raises an error that ends in -1.
    ''' </summary>
    Private Function VectorSort_Double2(ByRef Data As Double(), num As Long)
        On Error GoTo errorhandler
        Dim i As Integer
        Dim Indx() As Long
        Dim Temp() As Double

        ReDim Indx(num)
        ReDim Temp(num)
        ReDim Indx(num)
        ReDim Temp(num)

        ' Temp is a 1-based copy: Data(0) goes to Temp(1), and so on. Temp(0) is never used.
        For i = 0 To CInt(num - 1)
            Temp(i + 1) = Data(i)
        Next i

        IndexSortDbl((Temp), num, (Indx))

        ' Indx holds 1-based Temp positions, so Temp(Indx(k)) needs no -1 here, unlike the column
        ' sorts. Example: Data 5, 2, 9 gives Indx 2, 1, 3; ascending writes 2, 5, 9, and
        ' descending writes Data(2)=2, Data(1)=5, Data(0)=9.
        If (SortOrder = 1) Then
            For i = 0 To CInt(num - 1)
                Data(num - 1 - i) = Temp(Indx(i + 1))
            Next i
        Else
            For i = 0 To CInt(num - 1)
                Data(i) = Temp(Indx(i + 1))
            Next i
        End If

        VectorSort_Double2 = 1
        Exit Function

        'Check For Errors.
errorhandler:
        VectorSort_Double2 = -1
    End Function

    ''' <summary>
    ''' Single-precision vector sort with the same steps. It has no error handler, so a runtime
    ''' error such as a too-large num reaches the caller instead of producing -1.
    ''' </summary>
    Private Function VectorSort_Single2(ByRef Data() As Single, ByVal num As Long)

        Dim i As Integer
        Dim Indx() As Long
        Dim Temp() As Single

        ReDim Indx(num)
        ReDim Temp(num)
        ReDim Indx(num)
        ReDim Temp(num)

        For i = 0 To CInt(num - 1)
            Temp(i + 1) = Data(i)
        Next i

        ' Fills Indx(1..num) with the positions of Temp's values in ascending order; Temp itself
        ' is not reordered.
        IndexSortSng(Temp, num, Indx)

        If (SortOrder = 1) Then
            For i = 0 To CInt(num - 1)
                Data(num - 1 - i) = Temp(Indx(i + 1))
            Next i
        Else
            For i = 0 To CInt(num - 1)
                Data(i) = Temp(Indx(i + 1))
            Next i
        End If

        ' Returns 1 whenever the routine completes.
        VectorSort_Single2 = 1

    End Function

    ''' <summary>
    ''' Public single-precision vector sort. The loop counter is a Long, so there is no CInt
    ''' conversion. The error handler is set only after the arrays are allocated, so an allocation
    ''' failure reaches the caller.
    ''' </summary>
    Function VectorSort_Single(ByRef Data() As Single, num As Long)
        Dim i As Long
        Dim Indx(num) As Long
        Dim Temp(num) As Single
        ReDim Indx(num)
        ' Replaces the arrays sized by the Dim statements with new zero-filled arrays of the same
        ' bounds.
        ReDim Temp(num)
        On Error GoTo errorhandler


        For i = 0 To num - 1
            Temp(i + 1) = Data(i)
        Next i

        ' Temp(1..num) holds the keys; Indx(1..num) receives their ascending order.
        IndexSortSng(Temp, num, Indx)
        ' Descending order writes the smallest key into Data(num-1) and the largest into Data(0).
        If (SortOrder = 1) Then
            For i = 0 To num - 1
                Data(num - 1 - i) = Temp(Indx((i + 1)))
            Next i
        Else
            For i = 0 To num - 1
                Data(i) = Temp(Indx(i + 1))
            Next i
        End If

        VectorSort_Single = 1
        Exit Function

        'Check For Errors.
errorhandler:
        VectorSort_Single = -1
    End Function

    ''' <summary>
    ''' Long vector sort with an Integer loop counter, so num must fit CInt or the handler returns
    ''' -1.
    ''' </summary>
    Private Function VectorSort_Long2(ByRef Data() As Long, ByVal num As Long)
        On Error GoTo errorhandler
        Dim i As Integer
        Dim Indx() As Long
        Dim Temp() As Long
        ReDim Indx(num)
        ReDim Temp(num)

        ReDim Indx(num)
        ReDim Temp(num)

        For i = 0 To CInt(num - 1)
            Temp(i + 1) = Data(i)
        Next i

        ' Sorting by index leaves Temp intact, so values are read back from Temp through Indx.
        IndexSortLong(Temp, num, Indx)

        If (SortOrder = 1) Then
            For i = 0 To CInt(num - 1)
                Data(num - 1 - i) = Temp(Indx(i + 1))
            Next i
        Else
            For i = 0 To CInt(num - 1)
                Data(i) = Temp(Indx(i + 1))
            Next i
        End If

        VectorSort_Long2 = 1
        Exit Function

        'Check For Errors.
errorhandler:
        VectorSort_Long2 = -1
    End Function

    ''' <summary>
    ''' Public Long vector sort. It matches VectorSort_Single apart from the element type, including
    ''' the error handler being set after the array setup.
    ''' </summary>
    Function VectorSort_Long(ByRef Data() As Long, num As Long)
        Dim i As Long
        Dim Indx(num) As Long
        Dim Temp(num) As Long

        ReDim Indx(num)
        ReDim Temp(num)

        On Error GoTo errorhandler

        For i = 0 To num - 1
            Temp(i + 1) = Data(i)
        Next i

        ' Indx entries are 1-based positions into Temp, used directly in the write-back.
        IndexSortLong(Temp, num, Indx)

        If (SortOrder = 1) Then
            For i = 0 To num - 1
                Data(num - 1 - i) = Temp(Indx((i + 1)))
            Next i
        Else
            For i = 0 To num - 1
                Data(i) = Temp(Indx((i + 1)))
            Next i
        End If

        VectorSort_Long = 1
        Exit Function

        'Check For Errors.
errorhandler:
        VectorSort_Long = -1
    End Function

    ''' <summary>
    ''' Integer vector sort; both keys and loop counter are Integer, and num - 1 passes through
    ''' CInt.
    ''' </summary>
    Private Function VectorSort_Integer2(ByRef Data() As Integer, ByVal num As Long)
        On Error GoTo errorhandler
        Dim i As Integer
        Dim Indx() As Long
        Dim Temp() As Integer
        ReDim Indx(num)
        ReDim Temp(num)

        ReDim Indx(num)
        ReDim Temp(num)

        For i = 0 To CInt(num - 1)
            Temp(i + 1) = Data(i)
        Next i

        ' With num 0, no elements are copied or written, and the routine returns 1.
        IndexSortInt(Temp, num, Indx)

        If (SortOrder = 1) Then
            For i = 0 To CInt(num - 1)
                Data(num - 1 - i) = Temp(Indx(i + 1))
            Next i
        Else
            For i = 0 To CInt(num - 1)
                Data(i) = Temp(Indx(i + 1))
            Next i
        End If

        VectorSort_Integer2 = 1
        Exit Function

        'Check For Errors.
errorhandler:
        VectorSort_Integer2 = -1
    End Function

    Private Sub swap(ByVal A As Long, ByVal B As Long)
        Dim tmp As Long

        tmp = A
        A = B
        B = tmp
    End Sub

    ''' <summary>
    ''' Fills indx(1..n) with a permutation of 1..n such that arr(indx(1)) &lt;= arr(indx(2)) &lt;=
    ''' ... &lt;= arr(indx(n)). Both arrays must have an upper bound of at least n, and arr is only
    ''' read. The code has an insertion-sort path and a stack-driven partition path.
    ''' </summary>
    Private Sub IndexSortDbl(ByRef arr() As Double, ByVal n As Long, ByRef indx() As Long)
        Dim j As Long
        Dim i As Long
        Dim aa As Double
        Dim iq As Long
        Dim l As Long
        Dim n_stack As Long ' The size of the fixed-size stack used to simulate recursion.  You must ensure that this is large enough for your intended use (no arrays substantially larger than n_stack can be sorted).
        Dim istack() As Long
        Dim nsmall As Long
        Dim r As Long
        Dim middle As Long
        n_stack = 50
        Dim ID As Long
        ReDim istack(n_stack)
        ReDim istack(n_stack)

        r = n
        l = 1
        ' Because nsmall equals n, the first test sees r - l = n - 1 < n. The insertion sort
        ' therefore covers all of 1..n, and since iq is still 0 the loop then ends. For n of 0 or
        ' 1, the insertion loop does no work.
        nsmall = n

        ' Starts from the identity permutation, so position k refers to arr(k).
        For j = 1 To n
            indx(j) = j
        Next j

        Do
            If (r - l < nsmall) Then
                'Use insertion sort for small groups.
                For j = l + 1 To r
                    ' Example: keys 3, 1, 2 at positions 1..3. j=2 moves index 1 up and puts 2
                    ' first, giving 2, 1, 3. j=3 stops at key 1 <= 2, giving 2, 3, 1.
                    ID = indx(j)
                    aa = arr(ID)
                    ' The scan runs down to position 1, not to l. If it never exits early, i ends
                    ' at 0, so ID is stored in indx(1).
                    For i = j - 1 To 1 Step -1
                        ' Stopping on <= keeps equal keys in their original order.
                        If arr(indx(i)) <= aa Then
                            Exit For
                        End If
                        indx(i + 1) = indx(i)
                    Next i
                    indx(i + 1) = ID
                Next j

                ' iq is the count of occupied stack slots; zero means no pending subrange, so the
                ' sort is finished.
                If (iq = 0) Then
                    Exit Do
                End If
                ' Pending ranges are stored as pairs: the right bound at slot iq and the left
                ' bound at slot iq-1.
                r = istack(iq)
                iq = iq - 1
                l = istack(iq)
                iq = iq - 1
            Else
                ' Int floors, so for l=1 and r=10 the midpoint is Int(5.5) = 5.
                middle = Int((l + r) / 2)
                Call swap(indx(middle), indx(l + 1))
                If (arr(indx(l + 1)) > arr(indx(r))) Then
                    Call swap(indx(l + 1), indx(r))
                End If
                If (arr(indx(l)) > arr(indx(r))) Then
                    Call swap(indx(l), indx(r))
                End If
                If (arr(indx(l + 1)) > arr(indx(l))) Then
                    Call swap(indx(l + 1), indx(l))
                End If

                'Ínitialize for the partitioning
                i = l + 1
                ' The key at indx(l) becomes the partition value aa. i starts at l+1 and is
                ' advanced before its first test, so the upward scan begins at l+2.
                j = r
                ID = indx(l)


                aa = arr(ID)
                Do
                    i = i + 1
                    If (arr(indx(i)) < aa) Then
                        Do
                            j = j - 1
                        Loop Until (arr(indx(j)) > aa)
                        ' This is the only exit from the partition loop; the two scan positions
                        ' have crossed.
                        If (j < i) Then Exit Do
                        Call swap(indx(i), indx(j))
                    End If
                Loop ' infinite dwo loop for partitioning
                ' Places the partition index ID at position j.
                indx(l) = indx(j)
                indx(j) = ID

                ' Each push uses two slots, so 50 slots hold 25 pending ranges.
                iq = iq + 2
                If (iq > n_stack) Then
                    MsgBox("STACK too small")
                End If
                ' Compares the two sides, pushes the bounds of one, and narrows l..r to the other
                ' for the next pass.
                If (r - i + 1 >= j - l) Then
                    istack(iq) = r
                    istack(iq - 1) = i
                    r = j - 1
                Else
                    istack(iq) = j - 1
                    istack(iq - 1) = l
                    l = i
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Single-precision counterpart of IndexSortDbl. It fills indx(1..n) with ascending key
    ''' positions, and arr is only read.
    ''' </summary>
    Private Sub IndexSortSng(ByRef arr() As Single, ByVal n As Long, ByRef indx() As Long)
        Dim j As Long
        Dim i As Long
        Dim aa As Single
        Dim iq As Long
        Dim l As Long
        Dim n_stack As Long ' The size of the fixed-size stack used to simulate recursion.  You must ensure that this is large enough for your intended use (no arrays substantially larger than n_stack can be sorted).
        Dim istack() As Long
        Dim nsmall As Long
        Dim r As Long
        Dim middle As Long
        n_stack = 50
        Dim ID As Long
        ReDim istack(n_stack)
        ReDim istack(n_stack)

        r = n
        l = 1
        ' nsmall equals n here as well, so the first pass takes the insertion-sort branch over
        ' 1..n.
        nsmall = n

        For j = 1 To n
            indx(j) = j
        Next j

        Do
            If (r - l < nsmall) Then
                'Use insertion sort for small groups.
                For j = l + 1 To r
                    ID = indx(j)
                    aa = arr(ID)
                    For i = j - 1 To 1 Step -1
                        ' Ties keep their original order because the scan stops on <=.
                        If arr(indx(i)) <= aa Then
                            Exit For
                        End If
                        indx(i + 1) = indx(i)
                    Next i
                    indx(i + 1) = ID
                Next j

                ' An empty stack (iq = 0) ends the sort.
                If (iq = 0) Then
                    Exit Do
                End If
                r = istack(iq)
                iq = iq - 1
                l = istack(iq)
                iq = iq - 1
            Else
                middle = Int((l + r) / 2)
                Call swap(indx(middle), indx(l + 1))
                If (arr(indx(l + 1)) > arr(indx(r))) Then
                    Call swap(indx(l + 1), indx(r))
                End If
                If (arr(indx(l)) > arr(indx(r))) Then
                    Call swap(indx(l), indx(r))
                End If
                If (arr(indx(l + 1)) > arr(indx(l))) Then
                    Call swap(indx(l + 1), indx(l))
                End If

                'Ínitialize for the partitioning
                i = l + 1
                j = r
                ID = indx(l)


                aa = arr(ID)
                Do
                    i = i + 1
                    If (arr(indx(i)) < aa) Then
                        Do
                            j = j - 1
                        Loop Until (arr(indx(j)) > aa)
                        If (j < i) Then Exit Do
                        Call swap(indx(i), indx(j))
                    End If
                Loop ' infinite dwo loop for partitioning
                indx(l) = indx(j)
                indx(j) = ID

                ' Two stack slots are used per pushed range.
                iq = iq + 2
                If (iq > n_stack) Then
                    MsgBox("STACK too small")
                End If
                If (r - i + 1 >= j - l) Then
                    istack(iq) = r
                    istack(iq - 1) = i
                    r = j - 1
                Else
                    istack(iq) = j - 1
                    istack(iq - 1) = l
                    l = i
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Integer counterpart of IndexSortDbl. It compares Integer keys and returns the order in
    ''' indx(1..n).
    ''' </summary>
    Private Sub IndexSortInt(ByRef arr() As Integer, ByVal n As Long, ByRef indx() As Long)
        Dim j As Long
        Dim i As Long
        Dim aa As Integer
        Dim iq As Long
        Dim l As Long
        Dim n_stack As Long ' The size of the fixed-size stack used to simulate recursion.  You must ensure that this is large enough for your intended use (no arrays substantially larger than n_stack can be sorted).
        Dim istack() As Long
        Dim nsmall As Long
        Dim r As Long
        Dim middle As Long
        n_stack = 50
        Dim ID As Long
        ReDim istack(n_stack)
        ReDim istack(n_stack)

        r = n
        l = 1
        ' With nsmall = n, the first pass is an insertion sort over all n positions.
        nsmall = n

        For j = 1 To n
            indx(j) = j
        Next j

        Do
            If (r - l < nsmall) Then
                'Use insertion sort for small groups.
                For j = l + 1 To r
                    ID = indx(j)
                    aa = arr(ID)
                    For i = j - 1 To 1 Step -1
                        If arr(indx(i)) <= aa Then
                            Exit For
                        End If
                        indx(i + 1) = indx(i)
                    Next i
                    ' Places the saved index just above the last position whose key is less than
                    ' or equal to it.
                    indx(i + 1) = ID
                Next j

                If (iq = 0) Then
                    Exit Do
                End If
                r = istack(iq)
                iq = iq - 1
                l = istack(iq)
                iq = iq - 1
            Else
                middle = Int((l + r) / 2)
                Call swap(indx(middle), indx(l + 1))
                If (arr(indx(l + 1)) > arr(indx(r))) Then
                    Call swap(indx(l + 1), indx(r))
                End If
                If (arr(indx(l)) > arr(indx(r))) Then
                    Call swap(indx(l), indx(r))
                End If
                If (arr(indx(l + 1)) > arr(indx(l))) Then
                    Call swap(indx(l + 1), indx(l))
                End If

                'Ínitialize for the partitioning
                i = l + 1
                j = r
                ID = indx(l)


                aa = arr(ID)
                Do
                    i = i + 1
                    If (arr(indx(i)) < aa) Then
                        Do
                            j = j - 1
                        Loop Until (arr(indx(j)) > aa)
                        If (j < i) Then Exit Do
                        Call swap(indx(i), indx(j))
                    End If
                Loop ' infinite dwo loop for partitioning
                indx(l) = indx(j)
                indx(j) = ID

                ' Pushes a range as a right/left pair into the two newest slots.
                iq = iq + 2
                If (iq > n_stack) Then
                    MsgBox("STACK too small")
                End If
                If (r - i + 1 >= j - l) Then
                    istack(iq) = r
                    istack(iq - 1) = i
                    r = j - 1
                Else
                    istack(iq) = j - 1
                    istack(iq - 1) = l
                    l = i
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Long counterpart of IndexSortDbl. It compares 64-bit keys and returns the order in
    ''' indx(1..n).
    ''' </summary>
    Private Sub IndexSortLong(ByRef arr() As Long, ByVal n As Long, ByRef indx() As Long)
        Dim j As Long
        Dim i As Long
        Dim aa As Long
        Dim iq As Long
        Dim l As Long
        Dim n_stack As Long ' The size of the fixed-size stack used to simulate recursion.  You must ensure that this is large enough for your intended use (no arrays substantially larger than n_stack can be sorted).
        Dim istack() As Long
        Dim nsmall As Long
        Dim r As Long
        Dim middle As Long
        n_stack = 50
        Dim ID As Long
        ReDim istack(n_stack)
        ReDim istack(n_stack)

        r = n
        l = 1
        ' Setting nsmall to n sends the whole range 1..n through the insertion-sort branch first.
        nsmall = n

        For j = 1 To n
            indx(j) = j
        Next j

        Do
            If (r - l < nsmall) Then
                'Use insertion sort for small groups.
                For j = l + 1 To r
                    ID = indx(j)
                    aa = arr(ID)
                    For i = j - 1 To 1 Step -1
                        If arr(indx(i)) <= aa Then
                            Exit For
                        End If
                        indx(i + 1) = indx(i)
                    Next i
                    ' Each pass of j leaves indx(1..j) in ascending key order.
                    indx(i + 1) = ID
                Next j

                If (iq = 0) Then
                    Exit Do
                End If
                r = istack(iq)
                iq = iq - 1
                l = istack(iq)
                iq = iq - 1
            Else
                middle = Int((l + r) / 2)
                Call swap(indx(middle), indx(l + 1))
                If (arr(indx(l + 1)) > arr(indx(r))) Then
                    Call swap(indx(l + 1), indx(r))
                End If
                If (arr(indx(l)) > arr(indx(r))) Then
                    Call swap(indx(l), indx(r))
                End If
                If (arr(indx(l + 1)) > arr(indx(l))) Then
                    Call swap(indx(l + 1), indx(l))
                End If

                'Ínitialize for the partitioning
                i = l + 1
                j = r
                ID = indx(l)


                aa = arr(ID)
                Do
                    i = i + 1
                    If (arr(indx(i)) < aa) Then
                        Do
                            j = j - 1
                        Loop Until (arr(indx(j)) > aa)
                        If (j < i) Then Exit Do
                        Call swap(indx(i), indx(j))
                    End If
                Loop ' infinite dwo loop for partitioning
                indx(l) = indx(j)
                indx(j) = ID

                ' The stack grows by two slots per pending range.
                iq = iq + 2
                If (iq > n_stack) Then
                    MsgBox("STACK too small")
                End If
                If (r - i + 1 >= j - l) Then
                    istack(iq) = r
                    istack(iq - 1) = i
                    r = j - 1
                Else
                    istack(iq) = j - 1
                    istack(iq - 1) = l
                    l = i
                End If
            End If
        Loop
    End Sub


    ''' <summary>
    ''' Exposes the public field is_cpp; both the getter and the setter pass the value through
    ''' unchanged.
    ''' </summary>
    Public Property is_c_code() As Boolean
        Get
            Return is_cpp
        End Get
        Set(ByVal Value As Boolean)
            is_cpp = Value
        End Set

    End Property
    ''' <summary>
    ''' Sort direction read by every sort routine: 1 gives descending order, any other value
    ''' ascending. It is stored in m_SortOrder.
    ''' </summary>
    Public Property SortOrder() As Long
        Get
            SortOrder = m_SortOrder
        End Get
        Set(ByVal Value As Long)
            m_SortOrder = Value
        End Set
    End Property
End Class

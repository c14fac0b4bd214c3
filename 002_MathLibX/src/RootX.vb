''' <summary>
''' Finds where a caller-supplied one-variable function crosses zero, by bisection, and where it
''' reaches a minimum, by repeated parabolic interpolation. Each search calls the delegate it is
''' given and returns its answer through the ByRef Xfinal and Yfinal arguments. Both searches return
''' 0 once their step falls below xacc, or below 0.00001 if xacc is zero or negative. They return 1
''' after 101 passes without getting there. rootfind returns -1 when its two starting points show no
''' sign change. maxcalc supplies the parabola vertex that minmaxfind steps to.
''' </summary>
Public Class RootX
    Public M_RegKey As Long
    Declare Function c_rootfind Lib "mathdll.dll" (ByVal functionptr As Long, ByVal x1 As Double, ByVal x2 As Double, ByVal xacc As Double, ByRef xxx As Double, ByRef yyy As Double) As Long
    Declare Function c_minmaxfind Lib "mathdll.dll" (ByVal functionptr As Long, ByVal x1 As Double, ByVal x2 As Double, ByVal xacc As Double, ByRef xxx As Double, ByRef yyy As Double) As Long
    Public m_xx As Double
    Public xxx As Double
    Public yyy As Double
    Public m_yy As Double

    Private Sub RootX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' The setter keeps the value in memory and also persists it through SaveSetting. The getter
    ''' reads only the in-memory field and never reloads the stored setting.
    ''' </summary>
    Public Property RegKey() As Long
        Get
            RegKey = M_RegKey
        End Get
        Set(ByVal Value As Long)
            M_RegKey = Value
            SaveSetting("WELVETO", "Ran2", "Number", CStr(M_RegKey))
        End Set
    End Property

    ''' <summary>
    ''' The getter copies the public xxx into m_xx before returning it, so a direct write to xxx
    ''' replaces whatever the setter last stored. yy treats yyy the same way.
    ''' </summary>
    Public Property xx() As Double
        Get
            m_xx = xxx
            xx = m_xx
        End Get
        Set(ByVal Value As Double)
            xxx = Value
            m_xx = Value
        End Set
    End Property
    Public Property yy() As Double
        Get
            m_yy = yyy
            yy = m_yy
        End Get
        Set(ByVal Value As Double)
            yyy = Value
            m_yy = Value

        End Set
    End Property

    Public Function rootfind(ByVal initX1 As Double, ByVal initX2 As Double, ByVal xacc As Double, ByRef Xfinal As Double, ByRef Yfinal As Double, ByVal userfunc As roottestdel) As Long
        'OPTIONS xacc must be between 0 to 1 less than 0 becomes 0.00001 default
        Dim X1, X2, Y1, Y2, Y3, ROOT As Double
        Dim x1s, x2s, rootaccuracy As Double
        Dim counter As Long
        X1 = initX1
        X2 = initX2
        x1s = X1
        x2s = X2
        rootaccuracy = xacc
        If xacc <= 0.0# Then
            rootaccuracy = 0.00001
        End If
        Y1 = userfunc(X1)
        Y2 = userfunc(X2)
        ' Check sign and set up f(x1) and f(x2)
        If (Y1 * Y2 >= 0.0#) Then
            ' Because the test is >= 0, an endpoint where the function is exactly zero also
            ' returns -1, the same as a range with no sign change.
            rootfind = -1
            Exit Function
        Else
            ' biscection
            For counter = 0 To 100

                ' Only Y1, the value at the current left end, decides which half of the range is
                ' kept on each pass.
                Y1 = userfunc(x1s)
                Y2 = userfunc(x2s)
                'midpoint of biscection
                ROOT = (x1s + x2s) / 2.0#
                ' yroot=f(xroot)
                Y3 = userfunc(ROOT)
                'Y1*Y3 > 0 means that the root is above the bisecting root
                ' Y1*Y3 means that the root is below the bisecting root
                ' Y3 = 0 means that you have a bulls eye!!!
                If (Y1 * Y3 >= 0.0#) Then
                    ' When Y3 has the same sign as Y1, or is zero, the sign change lies in the
                    ' right half, so the left end moves up. For f(x)=x-1 on [0,3]: ROOT=1.5,
                    ' Y1=-1, Y3=0.5, the product is negative, so x2s becomes 1.5.
                    x1s = ROOT
                Else
                    x2s = ROOT
                End If
                ' The range halves on every pass. Starting 3 wide with accuracy 0.00001, it takes
                ' 19 passes, since 3/2^19 is about 5.7e-6.
                If (Math.Abs(x1s - x2s) < rootaccuracy) Then
                    Xfinal = ROOT
                    Yfinal = Y3
                    rootfind = 0
                    Exit Function
                End If
            Next counter
            Xfinal = ROOT
            Yfinal = Y3
            rootfind = 1
        End If
    End Function
    ''' <summary>
    ''' Returns the x of the vertex of the parabola through (t1,a1), (t2,a2) and (t3,a3), worked out
    ''' as an offset from t2. For (0,0), (1,1), (2,0): mresult=0 and the denominator is -4, giving
    ''' 1. Points on one straight line make the denominator 0, and t2 is returned.
    ''' </summary>
    Public Function maxcalc(ByVal t1 As Double, ByVal t2 As Double, ByVal t3 As Double, ByVal a1 As Double, ByVal a2 As Double, ByVal a3 As Double) As Double
        Dim m1, m2, mresult As Double
        m1 = t1 - t2
        m2 = t3 - t2
        mresult = m2 * m2 * a1 + a2 * m1 * m1 - a2 * m2 * m2 - m1 * m1 * a3
        m2 = 2.0# * (m2 * a1 - a2 * m2 + a2 * m1 - m1 * a3)
        If m2 <> 0.0# Then
            maxcalc = t2 + mresult / m2
        Else
            maxcalc = t2
        End If
    End Function

    Public Function minmaxfind(ByVal initX1 As Double, ByVal initX2 As Double, ByVal xacc As Double, ByRef Xfinal As Double, ByRef Yfinal As Double, ByVal userfunc As mintestdel) As Long
        Dim x(3) As Double
        Dim y(3) As Double
        Dim a1, a2, a3, counter, a5 As Long
        Dim rootaccuracy As Double
        Dim x1s, x2s As Double
        Dim ymin, ymax As Double
        x1s = initX1
        x2s = initX2
        rootaccuracy = xacc
        x(0) = x1s
        x(2) = x2s
        y(0) = userfunc(x(0))
        y(2) = userfunc(x(2))
        x(1) = (x(0) + x(2)) / 2.0#
        y(1) = userfunc(x(1))
        If xacc <= 0.0# Then
            rootaccuracy = 0.00001
        Else
            rootaccuracy = xacc
        End If
        ' determine menx (which way is the half step)
        ' biscection
        For counter = 0 To 100
            ' Start at very large values so the first y always replaces them.
            ymin = 10 ^ 31
            ymax = -(10 ^ 31)
            ' determine what is the max and min x loc, best to guess
            For a5 = 0 To 2
                ' get min
                If y(a5) < ymin Then
                    ymin = y(a5)
                    a2 = a5
                End If
                ' get max
                If y(a5) >= ymax Then
                    ymax = y(a5)
                    a1 = a5
                End If
            Next a5
            ' a1 is the index with the largest y; with >= a tie goes to the later index. a2 is the
            ' smallest y; with < a tie goes to the earlier index. a3 is the index left over. If
            ' all three y are equal, a1=2, a2=0 and a3=1.
            If (a1 = 0 Or a2 = 0) And (a1 = 2 Or a2 = 2) Then
                a3 = 1
            ElseIf (a1 = 0 Or a2 = 0) And (a1 = 1 Or a2 = 1) Then
                a3 = 2
            ElseIf (a1 = 1 Or a2 = 1) And (a1 = 2 Or a2 = 2) Then
                a3 = 0
            End If
            ' determine max or min

            ' now find x(max1)
            x(a1) = maxcalc(x(a3), x(a2), x(a1), y(a3), y(a2), y(a1))
            ' The point with the largest y is replaced by the parabola vertex, so the three points
            ' close in on a minimum.
            y(a1) = userfunc(x(a1))
            ' If the last xn[n] and current xn[n+1] are within the error then calc yroot
            If Math.Abs(x(a3) - x(a1)) < rootaccuracy Then
                ' The search stops when the new point lies within rootaccuracy of the unchanged
                ' point x(a3).
                Xfinal = x(a1)
                Yfinal = y(a1)
                minmaxfind = 0
                Exit Function
            End If
        Next counter
        Xfinal = x(a1)
        Yfinal = y(a1)
        minmaxfind = 1
    End Function

    Public Delegate Function roottestdel(ByVal x1 As Double) As Double
    Public Delegate Function mintestdel(ByVal x1 As Double) As Double
End Class

Option Strict Off
Option Explicit On
''' <summary>
''' Registration helpers shared by the controls.
''' </summary>
Module Module1
    ''' <summary>
    ''' Set by registercheck from the Ran1 setting and passed on to popupwarning.
    ''' </summary>
    Public iseed As Long
    '++++++++++++++++++++++++++++++++++++++++++++++++++++
    '  Function getrandom  generate a number between 0 and 53358
    '   if iseed=0 then reseed the generator
    ' input = long ( 1 to n for generation, 0 for reseed, -1 - -n for generation of same number)
    '   a number is returned between 0 and 53358

    Function getrandom(ByVal iseed As Long) As Long

        ' A non-negative argument reseeds from the timer, so the result is not repeatable. Rnd
        ' with a negative argument returns the same value for the same argument, which
        ' registercheck relies on.
        If iseed >= 0 Then
            'right now do a randomize call
            Randomize()
            ' Assigning to Long rounds, so the result can be any value from 0 to 53358 inclusive.
            getrandom = Rnd() * 53358
        Else
            getrandom = Rnd(iseed) * 53358
        End If
    End Function
    '+++++++++++++++++++++++++++++++++++++++++++++++++++
    ' public subroutine warning
    '++++++++++++++++++++++++++++++++++++++++++++++++++++
    Sub popupwarning(ByVal iseed As Long)
        On Error GoTo warningerror
warningerror:

    End Sub
    '++++++++++++++++++++++++++++++++++++++++++++++
    '  public function registercheck
    ' check for excessive use of program without registering
    '  use defaults if key values are deleted
    '  iseed is returned through the attribute list
    ' Input to this routine
    '   designmode true if ide else false
    '  return values
    '    iseed can not be 0 read from registry; 0 is place holder for init
    '    registered if true then iseed ok
    '     Unregistered if false then check number of times used active
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Function registercheck(ByVal designmode As Boolean, ByRef delta As Long) As Boolean
        Dim today As Date
        Dim temp As VariantType
        Dim M_RegKey As Long
        today = Now()
        ' A missing or non-numeric Ran1 value gives 0, which sends the designer into the first-use
        ' branch.
        temp = GetSetting("WELVETO", "Ran1", "Number", CStr(0))
        If IsNumeric(temp) Then
            iseed = temp
        Else
            iseed = 0
        End If
        temp = GetSetting("WELVETO", "Ran2", "Number", CStr(0))
        If IsNumeric(temp) Then
            M_RegKey = temp
        Else
            ' getrandom never returns a negative value, so a non-numeric key never matches.
            M_RegKey = -1
        End If


        '     registered if true then iseed ok

        If iseed = 0 And designmode = True Then
            ' The argument is non-negative, so a fresh random seed is stored.
            iseed = getrandom(10)        'currently just init
            SaveSetting("WELVETO", "Ran1", "Number", CStr(iseed))
            registercheck = False
            Exit Function
        End If
        ' The key is compared only at run time with a stored seed. Every other case returns True.
        If iseed <> 0 And designmode = False Then
            If getrandom(-iseed) <> M_RegKey Then ' checks generator against given iseed
                delta = 0
                ' Checks the next four seeds. Later matches overwrite earlier ones, and delta
                ' stays 0 if none match.
                If getrandom(-(iseed + 1)) = M_RegKey Then
                    delta = 1    'check generator n+1
                End If
                If getrandom(-(iseed + 2)) = M_RegKey Then
                    delta = 2    'check generator n+2
                End If
                If getrandom(-(iseed + 3)) = M_RegKey Then
                    delta = 3    'check generator n+3
                End If
                If getrandom(-(iseed + 4)) = M_RegKey Then
                    delta = 4    'check generator n+4
                End If
                registercheck = False
                Exit Function
            Else
                registercheck = True
                Exit Function
            End If
        Else
            'statement for code development
            registercheck = True
        End If

    End Function
End Module

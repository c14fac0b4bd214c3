Imports System.ComponentModel

Partial Public Class EncriptX
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

    Private Sub EncriptX_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


    ''' <summary>
    ''' Forward mode prepends Password to stringdata and shifts every character up by a
    ''' pseudo-random offset of 0 to 200. Reverse mode first checks that the leading characters
    ''' decode back to Password (ignoring case), then decodes the rest, dropping that prefix.
    ''' </summary>
    Public Function encrypt(ByVal Password As String, ByRef stringdata As String, ByVal forward As Boolean) As Boolean
        Dim validpassword As Boolean
        Dim asci As Long
        Dim tempchr1, tempchrs As String
        Dim e As String
        Dim temp As String
        Dim k As Long
        Dim m As Long
        Dim maxasci As Integer = 255
        Dim temppasswordasc As Long
        Dim numran As Single
        Dim maxran As Integer = 200
        Dim ctr As Long
        On Error GoTo errorhandler
        validpassword = False
        tempchrs = ""
        For k = 1 To Len(Password)
            tempchr1 = Mid$(Password, k, 1)
            asci = asci + Asc(tempchr1)
        Next k
        ' A negative argument reseeds Rnd from the sum of the password's character codes, so both
        ' directions draw the same offsets in the same order. Max keeps the argument at -1 or
        ' below even for an empty password.
        numran = Rnd(-Math.Max(asci, 1))
        Randomize(asci)
        If forward = True Then
            temp = Password + stringdata
        Else
            temp = stringdata
        End If
        If forward = False Then
            e = ""
            ' Consumes one offset per password character, matching the prefix added when encoding.
            For k = 1 To Len(Password)
                m = CLng(Rnd() * maxran)
                tempchr1 = Mid$(temp, k, 1)
                temppasswordasc = Asc(tempchr1)
                temppasswordasc = temppasswordasc - m
                If temppasswordasc < 0 Then temppasswordasc = temppasswordasc + maxasci + 1
                If temppasswordasc > maxasci Then temppasswordasc = temppasswordasc - maxasci - 1
                tempchr1 = Chr(temppasswordasc)
                e = e + tempchr1
            Next k
            If StrComp(Password, e, vbTextCompare) <> 0 Then Exit Function
        End If
        ' Make the encrypted data to be written here.
        e = ""
        ' Decoding starts after the password prefix.
        If forward = True Then ctr = 1 Else ctr = Len(Password) + 1
        For k = ctr To Len(temp)
            m = CLng(Rnd() * maxran)
            tempchr1 = Mid$(temp, k, 1)
            temppasswordasc = Asc(tempchr1)
            If forward = True Then
                temppasswordasc = temppasswordasc + m
            Else
                temppasswordasc = temppasswordasc - m
            End If
            ' Wraps codes into 0 to 255. For example, 122 + 150 = 272 becomes 16, and decoding 16
            ' - 150 = -134 becomes 122.
            If temppasswordasc < 0 Then temppasswordasc = temppasswordasc + maxasci + 1
            If temppasswordasc > maxasci Then temppasswordasc = temppasswordasc - maxasci - 1
            tempchr1 = Chr(temppasswordasc)
            e = e + tempchr1
        Next k
        stringdata = e
        validpassword = True
' Errors and a failed password check return False, leaving stringdata untouched.
errorhandler:
        encrypt = validpassword
    End Function
End Class

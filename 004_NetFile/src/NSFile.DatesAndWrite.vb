' Converts record date text between separated forms and a packed six-character form, and writes
' values into the open file at byte positions derived from a record number. Every position is
' (NNreg - 1) * REGLEN + 1 plus an O entry, so each record occupies one fixed-length slot. Each
' lock and write routine traps errors and re-runs the failing statement with Resume. It raises its
' own error number only after 500 failures, so a caller sees either success or one final error. In
' the packed form, a year from 2000 on stores its decade digit as a letter 17 character codes
' higher, so 2 becomes C.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.VisualBasic.Compatibility
Imports System.Security.Permissions
Partial Public Class NSFile

    ''' <summary>
    ''' Picks one of two conversion tables by DateWCero. In the first table, a ten-character date
    ''' whose characters 7 to 8 are neither "19" nor "20" leaves the result as "".
    ''' </summary>
    Private Function LFECHA(ByVal fh As String) As String
        Dim Century As Boolean = True
        Dim Fech As String = ""
        ' Century is always True here, so the second table runs when DateWCero is True.
        Select Case DateWCero
            Case False '.100.
                Select Case VB.Len(fh)
                    Case 10
                        Select Case VB.Mid$(fh, 7, 2)
                            Case "19"
                                ' "15/03/1999" becomes "990315".
                                Fech = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & _
                                       VB.Mid$(fh, 1, 2)
                            Case "20"
                                ' "15/03/2024" takes "2" (code 50), adds 17 to get code 67 "C",
                                ' then appends "4", "03" and "15", giving "C40315"; digits 0 to 9
                                ' map to A to J.
                                Fech = VB.Chr(VB.Asc(VB.Mid$(fh, 9, 1)) + 17) & VB.Mid$(fh, 10, 1) &
                                       VB.Mid$(fh, 4, 2) & VB.Mid$(fh, 1, 2)
                        End Select
                    Case 9
                        ' The result is ten characters with slashes, not packed. Characters 7 to 8
                        ' of DateString are the first two year digits of the current system date,
                        ' so the century comes from today rather than from fh.
                        Fech = VB.Mid$(fh, 4, 2) & "/" & VB.Mid$(fh, 1, 2) & "/" & _
                               VB.Mid$(DateString, 7, 2) & VB.Mid$(fh, 7, 2)
                    Case 8
                        ' "15/03/24" becomes "240315" with no century letter, unlike the
                        ' ten-character case.
                        Fech = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & VB.Left$(fh, 2)
                    Case 7
                        ' The added "0" pads a one-character lead: "5/03/24" becomes "240305".
                        Fech = VB.Right(fh, 2) & VB.Mid$(fh, 3, 2) & "0" & VB.Left$(fh, 1)
                    Case 6
                        ' A first character above code 64 is a century letter: "C40315" gives
                        ' Chr(67 - 17) = "2" and returns "15/03/2024".
                        If Asc(VB.Left$(fh, 1)) > 64 Then
                            Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/20" &
                                   VB.Chr(CInt(VB.Asc(VB.Left$(fh, 1))) - 17) &
                                   VB.Mid$(fh, 2, 1)
                        Else
                            Dim Years As Integer
                            ' Val, as in the other branch, gives 0 for non-numeric text, and so 20xx.
                            Years = VB.Val(VB.Left$(fh, 2))
                            ' Two-digit years pivot at 60: "590101" gives "01/01/2059" and
                            ' "600101" gives "01/01/1960".
                            If Years < 60 Then
                                Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/20" & VB.Left$(fh, 2)
                            Else
                                Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/19" & VB.Left$(fh, 2)
                            End If
                        End If
                    Case Else
                        ' Other lengths give "ERROR" here but six spaces in the second table.
                        Fech = "ERROR"
                End Select
            Case Century '.100.
                Select Case VB.Len(fh)
                    Case 10
                        ' The century is dropped even for 2000s, so "15/03/2024" and "15/03/1924"
                        ' both become "240315".
                        Fech = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & _
                               VB.Mid$(fh, 1, 2)
                    Case 9
                        Fech = VB.Mid$(fh, 4, 2) & "/" & VB.Mid$(fh, 1, 2) & "/" & _
                               VB.Mid$(DateString, 7, 2) & VB.Mid$(fh, 7, 2)
                    Case 8
                        Fech = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & VB.Left$(fh, 2)
                    Case 7
                        Fech = VB.Right(fh, 2) & VB.Mid$(fh, 3, 2) & "0" & VB.Left$(fh, 1)
                    Case 6
                        If Asc(VB.Left$(fh, 1)) > 64 Then
                            Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/20" &
                                   VB.Chr(CInt(VB.Asc(VB.Left$(fh, 1))) - 17) &
                                   VB.Mid$(fh, 2, 1)
                        Else
                            Dim Years As Double
                            Years = VB.Val(VB.Left$(fh, 2))
                            If Years < 60 Then
                                Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/20" & VB.Left$(fh, 2)
                            Else
                                Fech = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/19" & VB.Left$(fh, 2)
                            End If
                        End If
                    Case Else
                        Fech = VB.Space(6)
                End Select
        End Select
        LFECHA = Fech
    End Function
    ''' <summary>
    ''' Two consecutive Select blocks test UsoDLLWithCNT, and only the one matching its Boolean
    ''' value assigns the result. The False table keeps two-digit years, while the True table packs
    ''' eight-character dates with the century letter.
    ''' </summary>
    Private Function CFECHA(ByVal fh As String) As String
        Select Case UsoDLLWithCNT '.102.
            Case False
                Select Case VB.Len(fh)
                    Case 10
                        ' Swaps the first two parts and keeps only the last two year digits:
                        ' "15/03/2024" becomes "03/15/24".
                        CFECHA = VB.Mid$(fh, 4, 2) & "/" & VB.Mid$(fh, 1, 2) & "/" & _
                                 VB.Right(fh, 2)
                    Case 8
                        CFECHA = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & VB.Left$(fh, 2)
                    Case 7
                        CFECHA = VB.Right(fh, 2) & VB.Mid$(fh, 3, 2) & "0" & VB.Left$(fh, 1)
                    Case 6
                        ' A NUL first character gives eight spaces here but "00/00/00" in the True
                        ' table.
                        If VB.Asc(fh) = 0 Then
                            CFECHA = VB.Space(8)
                        Else
                            If VB.Asc(VB.Left$(fh, 1)) > 64 Then
                                ' The letter is decoded to a two-digit year only: "C40315" becomes
                                ' "15/03/24".
                                CFECHA = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/" &
                                         VB.Chr(CInt(VB.Asc(VB.Left$(fh, 1))) - 17) &
                                         VB.Mid$(fh, 2, 1)
                            Else
                                CFECHA = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/" & _
                                         VB.Left$(fh, 2)
                            End If
                        End If
                    Case Else
                        CFECHA = VB.Space(6)
                End Select
        End Select
        Select Case UsoDLLWithCNT '.102.
            Case True
                Select Case VB.Len(fh)
                    Case 10
                        CFECHA = VB.Mid$(fh, 4, 2) & "/" & VB.Mid$(fh, 1, 2) & "/" & _
                                 VB.Right(fh, 2)
                    Case 8
                        Dim Ano As String
                        Ano = VB.Right(fh, 2)
                        ' This is a string comparison, but for two digits it orders like numbers
                        ' and matches the pivot of 60 used in LFECHA. "15/03/24" becomes "C40315",
                        ' while "15/03/99" stays "990315".
                        If Ano < "60" Then '.700.
                            CFECHA = VB.Chr(CInt(VB.Asc(VB.Mid$(fh, 7, 1))) + 17) & VB.Right(fh, 1) & VB.Mid$(fh, 4, 2) & VB.Left$(fh, 2)
                        Else '.700.
                            CFECHA = VB.Right(fh, 2) & VB.Mid$(fh, 4, 2) & VB.Left$(fh, 2)
                        End If '.700.
                    Case 7
                        CFECHA = VB.Right(fh, 2) & VB.Mid$(fh, 3, 2) & "0" & VB.Left$(fh, 1)
                    Case 6
                        If VB.Asc(fh) = 0 Then '.700. Hay veces
                            CFECHA = "00/00/00"
                        Else
                            If VB.Asc(VB.Left$(fh, 1)) > 64 Then
                                CFECHA = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/" & _
                                         VB.Chr(CInt(VB.Asc(VB.Left$(fh, 1))) - 17) & VB.Mid$(fh, 2, 1)
                            Else
                                CFECHA = VB.Right(fh, 2) & "/" & VB.Mid$(fh, 3, 2) & "/" & _
                                         VB.Left$(fh, 2)
                            End If
                        End If
                    Case Else
                        CFECHA = "ERROR"
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Builds text from "I\", FI and GetInsKeys() before calling Fabsp. Any nonzero Erro raises
    ''' 50221, whose message holds Erro and that text; only when Erro is zero does PutIns(NREG) run.
    ''' </summary>
    Private Sub ins()
        text = "I\" & FI & GetInsKeys()
        Fabsp()
        If Erro Then
            VB.Information.Err().Raise(50221, , "Error indexados: " & Str(Erro) & " insertando registro " & text)
        Else
            PutIns(NREG)
        End If
    End Sub

    ''' <summary>
    ''' With FromField 0 it locks fields 1 through TP. With only FromField given it locks that
    ''' single field, and otherwise FromField through ToField.
    ''' </summary>
    Private Sub Lockfield(ByRef NNreg As Integer, Optional ByRef FromField As Integer = 0, Optional ByRef ToField As Integer = 0)
        On Error GoTo d3
        Dim NC As Integer
        Dim PosIniNreg As Integer
        Dim PosEndNreg As Integer
        Dim PosIniFrom As Integer
        Dim PosEndTo As Integer
        If FromField = 0 Then 'Bloquea todo el registro
            PosIniFrom = 1 : PosEndTo = TP
        Else 'Bloquea los campos from .. to
            If ToField = 0 Then
                PosIniFrom = FromField : PosEndTo = FromField
            Else
                PosIniFrom = FromField : PosEndTo = ToField
            End If
        End If
        ' With REGLEN 100, NNreg 3, O(2) = 10 and O(3) = 18, locking field 2 alone covers
        ' positions 211 to 218.
        PosIniNreg = (NNreg - 1) * REGLEN + 1 + O(PosIniFrom)
        PosEndNreg = (NNreg - 1) * REGLEN + O(PosEndTo + 1)
        ' FI is the file number passed to Lock. The range ends just before the position of field
        ' PosEndTo + 1, so O needs an entry past the last locked field.
        FileSystem.Lock(FI, PosIniNreg, PosEndNreg)
d2:     Exit Sub
' Like the Put routines, this retries the failing lock, and raises 50223 after 500 tries.
d3:     NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50223, , VB.Information.Err().Description & "  intentando bloquear registro")
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes DCANT as eight bytes at the field's position within the record.
    ''' </summary>
    Private Sub PutDouble(ByRef NNreg As Long, ByRef Field As Integer, ByRef DCANT As Double)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        ' With REGLEN 64, NNreg 2 and O(Field) = 12, POS is 77.
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, DCANT, POS)
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        ' NC counts every failure in this call, and Resume re-executes the FilePut. The 501st
        ' failure raises 50224 carrying the last error's description.
        Resume
    End Sub
    ''' <summary>
    ''' Writes the DateTime at the field's position, using the same retry rule as PutDouble.
    ''' </summary>
    Private Sub PutDateTime(ByRef NNreg As Long, ByRef Field As Integer, ByRef DDate As DateTime)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, DDate, POS)
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes text to a field at a width fixed by the current length of c(Field).
    ''' </summary>
    Private Sub PutField(ByRef NNreg As Long, ByRef Field As Integer, ByRef Variable As String)
        On Error GoTo e0
        Dim POS As Long
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        ' LSet pads or truncates: "AB" into a five-character field gives "AB   ", and "ABCDEFG"
        ' gives "ABCDE". This keeps neighbouring fields from being overwritten, and the padded
        ' text is also stored back into c(Field).
        c(Field) = VB.LSet(Variable, VB.Len(c(Field)))
        FileSystem.FilePut(FI, c(Field), POS, False)
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Rewrites every field of one record from c, in order from field 1 to TP.
    ''' </summary>
    Private Sub putit(ByRef NNreg As Long)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        Dim J As Integer
        POS = (NNreg - 1) * REGLEN + 1
        ' The writes below pass no position, so each one continues where the previous ended. Field
        ' order and each written width must therefore match the offsets that O gives.
        FileSystem.Seek(FI, POS)
        For J = 1 To TP
            ' D(J) picks the written width: 1 writes a 2-byte Short, 2 and 6 a 4-byte Single, 3, 7
            ' and 80 to 85 an 8-byte Double, and 4 a 4-byte Integer. Any other code writes c(J) as
            ' it is.
            Select Case D(J)
                Case 1
                    Dim D1 As Short
                    ' If c(J) cannot convert to a number, Resume repeats the same failing
                    ' assignment, so the routine ends by raising 50224.
                    D1 = c(J)
                    FileSystem.FilePut(FI, D1) '.700.
                Case 2, 6
                    Dim SSSngl As Single
                    SSSngl = c(J)
                    FileSystem.FilePut(FI, SSSngl)
                Case 3, 7, 80 To 85 '.800. (2)
                    Dim DDBL As Double
                    DDBL = c(J)
                    FileSystem.FilePut(FI, DDBL)
                Case 4
                    Dim D4 As Integer
                    D4 = c(J)
                    FileSystem.FilePut(FI, D4) '.700.
                Case Else
                    FileSystem.FilePut(FI, c(J), , False)
            End Select
        Next
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes a four-byte Single at the field's position, retrying as PutDouble does.
    ''' </summary>
    Private Sub PutSingle(ByRef NNreg As Long, ByRef Field As Integer, ByRef SCANT As Single)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, SCANT, POS)
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes a two-byte Short at the field's position, retrying as PutDouble does.
    ''' </summary>
    Private Sub PutShort(ByRef NNreg As Long, ByRef Field As Integer, ByRef ICANT As Short)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, ICANT, POS) '.700.
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes a four-byte Integer at the field's position, retrying as PutDouble does.
    ''' </summary>
    Private Sub PutInteger(ByRef NNreg As Long, ByRef Field As Integer, ByRef ICANT As Integer)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, ICANT, POS) '.700.
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
    ''' <summary>
    ''' Writes an eight-byte Long at the field's position, retrying as PutDouble does.
    ''' </summary>
    Private Sub PutLong(ByRef NNreg As Long, ByRef Field As Integer, ByRef LCANT As Long)
        On Error GoTo e0
        Dim POS As Integer
        Dim NC As Integer
        POS = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileSystem.FilePut(FI, LCANT, POS) '.700.
        Exit Sub
e0:
        NC = NC + 1
        If NC > 500 Then
            VB.Information.Err().Raise(50224, , VB.Information.Err().Description)
        End If
        Resume
    End Sub
End Class

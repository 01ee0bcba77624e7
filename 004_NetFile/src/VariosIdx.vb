''' <summary>
''' Parsing helpers for filter text and numbers, with no shared state between them. Some trim
''' wildcard marks or quotes, read a trailing AND/OR connector, or find which of two substrings
''' comes first. Others convert text to numbers under the current decimal separator. cCSng and cCDbl
''' call DecimalSep before parsing.
''' </summary>
Module VariosIdx
    Public Function CleanCondition(TemStr As String) As String
        CleanCondition = Trim(TemStr)
        ' Removes one trailing "*", then one trailing "?", then one leading "*", so " *ab?* "
        ' becomes "*ab?", then "*ab", then "ab".
        If Right(CleanCondition, 1) = "*" Then CleanCondition = Left(CleanCondition, Len(CleanCondition) - 1)
        If Right(CleanCondition, 1) = "?" Then CleanCondition = Left(CleanCondition, Len(CleanCondition) - 1)
        If Left(CleanCondition, 1) = "*" Then CleanCondition = Mid(CleanCondition, 2)
    End Function

    Public Function GetCondition(ByRef Cond As String) As Integer
        ' Return true if condition is and, else returns false
        If Right(Trim(Cond), 3) = "AND" Then
            GetCondition = 1
        ElseIf Right(Trim(Cond), 2) = "OR" Then
            GetCondition = 0
        Else
            Err.Raise(50230, , "Error en filtro: " & Cond)
        End If
    End Function

    Public Function CleanApostrofes(ByRef StrVal As String) As String
        ' The caller's string loses one leading and one trailing quote before the trim, so "' a '"
        ' yields "a".
        If Left(StrVal, 1) = "'" Then StrVal = Mid(StrVal, 2)
        If Right(StrVal, 1) = "'" Then StrVal = Left(StrVal, Len(StrVal) - 1)
        CleanApostrofes = Trim(StrVal)
    End Function

    Public Function FirstPos(ByRef StrVal As String, ByRef Str1 As String, _
    ByRef Str2 As String) As Integer
        ' InStr gives 0 when a substring is absent, so the smaller position wins and a missing
        ' substring yields 0.
        FirstPos = IIf(InStr(StrVal, Str1) > InStr(StrVal, Str2), _
        InStr(StrVal, Str2), InStr(StrVal, Str1))
    End Function

    Public Sub Swap(ByRef Var1 As Integer, ByRef Var2 As Integer)
        Dim Temp As Integer
        Temp = Var1
        Var1 = Var2
        Var2 = Temp
    End Sub

    Function UpOne(ByVal StrVal As String) As String
        ' Adds one to the last character's code, so "abc" becomes "abd"; a non-empty string is
        ' expected.
        Mid(StrVal, Len(StrVal), 1) = Chr(Asc(Mid(StrVal, Len(StrVal), 1)) + 1)
        UpOne = StrVal
    End Function

    Public Function cCSng(ByVal Valor As String) As Single
        ' Algunos decimales se pueden dar con (,) y otros con (.)
        ' asi que si Val no los interpreta, sustituimos uno :-)
        If InStr(Valor, ".") Then Mid$(Valor, InStr(Valor, "."), 1) = DecimalSep()
        Try
            cCSng = CSng(Valor)
        Catch ex As Exception
            cCSng = 0
        End Try
    End Function

    Public Function cCDbl(ByVal Valor As String) As Double
        ' Algunos decimales se pueden dar con (,) y otros con (.)
        ' asi que si Val no los interpreta, sustituimos uno :-)
        If InStr(Valor, ".") Then Mid$(Valor, InStr(Valor, "."), 1) = DecimalSep()
        Try
            cCDbl = CDbl(Valor)
        Catch ex As Exception
            cCDbl = 0
        End Try
    End Function

    Function DecimalSep() As String
        Dim V11 As String
        V11 = CStr(1.1)
        ' Formats 1.1 and takes its second character, the local separator.
        DecimalSep = Mid(V11, 2, 1)
    End Function

    Function TableDir() As String
        TableDir = "Tablas\"
    End Function

    Function Vax(ByVal StrVal As String) As Double
        On Error Resume Next
        StrVal = Trim(StrVal)
        If Len(StrVal) = 0 Then Vax = 0 : Exit Function
        ' Only text starting with codes 43 to 57 is converted; anything else, or a failed
        ' conversion under Resume Next, leaves 0.
        Select Case Asc(StrVal)
            Case 43 To 57
                If InStr(StrVal, ".") = 0 Then
                    Vax = StrVal
                Else
                    If InStr(StrVal, ",") > 0 And InStr(StrVal, ".") > 0 Then
                        Vax = CDbl(StrVal)
                    Else
                        Vax = Val(StrVal)
                    End If
                End If
        End Select
    End Function
End Module

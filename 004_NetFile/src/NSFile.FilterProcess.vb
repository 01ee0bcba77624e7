' Narrows lists of record numbers in two ways: by scanning a data file for a text, and by testing
' stored field values against conditions. DoSearch reads the fixed-length records of FI in chunks
' and reports each record holding the text, either anywhere or inside one field. DoSearchMem scans
' FiMem, whose entries are split by Chr(255), and reads each hit's record number from the bytes
' before its marker. FilterProcess splits a condition string at AND and OR and hands each piece to
' FilterAndProcess, which keeps the records that pass, or to FilterOrProcess.
Partial Public Class NSFile

    ''' <summary>
    ''' Pages results with FilterCount1 and FilterCount2, which keep counting across calls. The
    ''' first m_StartPos calls add nothing, the next m_MaxRegs calls add NNreg, and any later call
    ''' returns False without adding. With m_StartPos 10 and m_MaxRegs 5, calls 11 to 15 add and
    ''' call 16 returns False. A True result does not mean the record was added.
    ''' </summary>
    Private Function AddRegs(ByRef NNregs As ArrayList, ByVal NNreg As Integer) As Boolean
        FilterCount1 = FilterCount1 + 1
        If FilterCount1 > m_StartPos Then
            FilterCount2 = FilterCount2 + 1
            If FilterCount2 > m_MaxRegs Then
                Return False
            End If
            NNregs.Add(NNreg)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends to NNregs, in file order, each record of FI that contains SearchTxt, and returns
    ''' that same list. KeyField 0 accepts a hit anywhere in the record. Any other value accepts
    ''' only a hit lying wholly inside that field, whose bounds come from O.
    ''' </summary>
    Private Function DoSearch(ByRef KeyField As Integer, ByRef SearchTxt As String, ByRef NNregs As ArrayList, ByRef IsText As Boolean) As ArrayList
        Dim CM As CompareMethod
        If IsText = True Then
            CM = CompareMethod.Text
        Else
            CM = CompareMethod.Binary
        End If
        ' A chunk holds as many whole records as fit in 32767 characters: with REGLEN 100 that is
        ' 327 records, or 32700 bytes. Reads start at byte 1 and step by this multiple of REGLEN,
        ' so each chunk begins on a record boundary and the record arithmetic below holds.
        Dim RegsChunk As Integer = 32767 \ REGLEN
        Dim LenChunk As Integer = RegsChunk * REGLEN
        Dim K1 As Integer, K As Integer, K2 As Integer
        Dim Buffer As String
        Buffer = Space(LenChunk)
        Seek(FI, 1)
        K2 = 1
        Dim Position As Integer
        If KeyField = 0 Then
            Do While K2 < LOF(FI)
                FileGet(FI, Buffer, K2)
                K1 = 1
                Do
                    Position = InStr(K1, Buffer, SearchTxt, CM)
                    If Position = 0 Then Exit Do
                    ' With K2 1, Position 150 and REGLEN 100, Int(149 / 100) + 1 gives record 2,
                    ' which spans file bytes 101 to 200.
                    Dim NNreg As Integer = Int((K2 + Position - 2) / REGLEN) + 1
                    NNregs.Add(NNreg)
                    ' The scan resumes after the matched record, so one record is added once, not
                    ' once per hit.
                    K1 = (NNreg * REGLEN) - K2 + 2
                Loop
                K2 = K2 + LenChunk
            Loop
        Else
            Do While K2 < LOF(FI)
                FileGet(FI, Buffer, K2)
                K1 = 1
                Do
                    ' Text compares case-insensitively; binary numbers compare byte for byte.
                    Position = InStr(K1, Buffer, SearchTxt, CM)
                    If Position = 0 Then Exit Do
                    K = Int((K2 + Position - 2) \ REGLEN) + 1
                    ' PStr is the match's 1-based position inside its record. With REGLEN 100, K2
                    ' 1 and Position 150, K is 149 \ 100 + 1 = 2 and PStr is 150 + 1 - 100 - 1 =
                    ' 50, so the match sits at byte 50 of record 2.
                    Dim PStr As Integer = Position + K2 - (K - 1) * REGLEN - 1
                    If PStr < 1 Then PStr = REGLEN + PStr
                    ' With O(KeyField) 10, O(KeyField + 1) 30 and a 5-character text, only hits
                    ' starting at bytes 11 to 26 pass, so the text ends by byte 30.
                    If PStr > O(KeyField) And ((PStr + Len(SearchTxt)) <= O(KeyField + 1) + 1) Then 'And Text that begins in the right position to the left beginning of the field with key KeyField+1
                        NNregs.Add(K)
                        K1 = (K * REGLEN) - K2 + 2
                    Else
                        ' A hit outside the field moves on by only one character, so a later hit
                        ' in the same record can still fall inside the field.
                        K1 = Position + 1
                    End If
                Loop
                K2 = K2 + LenChunk
            Loop
        End If
        Return NNregs
    End Function

    ''' <summary>
    ''' Searches FiMem for SearchTxt, always case-insensitively, and returns NNregs with one record
    ''' number added per hit. Each number is the 4-byte Long stored just before the Chr(255) that
    ''' precedes the hit. Chunks here do not follow record boundaries, so each new read backs up
    ''' over the end of the previous one.
    ''' </summary>
    Private Function DoSearchMem(ByRef KeyField As Integer, ByRef SearchTxt As String, ByRef NNregs As ArrayList, ByRef IsText As Boolean) As ArrayList

        Dim K, K2, Position, MPos, NNreg As Integer
        Dim FError As Boolean = False
        Dim Buffer As String

        Const LenChunk As Integer = 32768

        Buffer = Space(LenChunk)
        Seek(FiMem, 1)

        K2 = 1
        Do While K2 < LOF(FiMem)
            'S'ha de llegir el buffer sense sobrepasar el seu final 
            FileGet(FiMem, Buffer, K2)
            MPos = InStrRev(Buffer, Chr(255))
            K = 1

            Do
                Position = InStr(K, Buffer, SearchTxt, CompareMethod.Text)

                If Position = 0 Then Exit Do

                ' The nearest marker at or before the hit marks its entry, and CVL decodes the
                ' four bytes right before that marker.
                NNreg = CVL(Mid(Buffer, InStrRev(Buffer, Chr(255), Position) - 4, 4))
                NNregs.Add(NNreg)
                ' The scan resumes 8 characters before the next marker after the hit, which skips
                ' the rest of the matched entry.
                K = InStr(Position, Buffer, Chr(255)) - 8
                ' If that point is not past the hit, Position moves forward until a marker more
                ' than 8 characters beyond it is found, so the search keeps moving. When InStr
                ' finds no marker, K becomes -8 and this chunk's scan ends at ECLA.
                Do While K <= Position
                    If K <= 0 Then GoTo ECLA
                    Position = Position + 1
                    K = InStr(Position, Buffer, Chr(255)) - 8
                Loop
            Loop
ECLA:
            ' FError is set only before the final, shortened read, so the loop ends once that read
            ' has been scanned.
            If FError Then Exit Do

            ' The next read starts 7 bytes before this buffer's last marker. With K2 1 and the
            ' last marker at character 30000, K2 becomes 29993, so the entry cut off at the chunk
            ' end is read again whole, with the number before its marker.
            K2 = K2 + InStrRev(Buffer, Chr(255)) - 8
            ' When the next full read would pass the end of the file, the buffer is cut to the LOF
            ' - K2 + 1 bytes that remain.
            If K2 + Len(Buffer) > LOF(FiMem) Then
                Buffer = Space(CInt(LOF(FiMem)) - K2 + 1)
                FError = True
            End If
        Loop

        Return NNregs

    End Function

    ''' <summary>
    ''' Returns a new list holding the records of NNregs whose field passes one condition.
    ''' FilterGetCondition splits Parametros into the field index Operador, the comparison Signe and
    ''' the value text EQS. D(Operador) gives the field's type, which picks a typed reader, or
    ''' GetField for the remaining types.
    ''' </summary>
    Private Function FilterAndProcess(ByRef Parametros As String, ByRef NNregs As ArrayList) As ArrayList
        'Com hi ha <> i < <- x qui es da en quadrar la str i interpretar-la
        Dim EQS As String = ""
        Dim Total As Integer = 0
        Dim oNNregs As ArrayList = New ArrayList

        Dim IsMuch As Boolean
        Dim Limit As Integer

        ' Lists of more than 2000 records raise Progress every Limit records, with the percent
        ' done. For example, 5000 records give a Limit of 50 and Progress values from 1 to 100.
        If NNregs.Count > 2000 Then
            IsMuch = True
            Limit = NNregs.Count * 0.01
        End If

        Dim i As Integer = 0
        Dim NNreg As Integer
        Dim A As Boolean
        Dim Operador As Integer
        Dim Signe As Integer

        FilterGetCondition(Parametros, Operador, Signe, EQS)
        Dim MFi As Integer
        Dim MinS As Short
        Dim MinL As Integer
        Dim MinE As Single
        Dim MinD As Double
        ' EQS is converted once to the field's numeric type, so each record is compared number to
        ' number. For other types the Min values stay unset and EQS is compared as text.
        Select Case D(Operador)
            Case Tipus.tgShort
                MinS = EQS
            Case Tipus.tgSingle, Tipus.tgCurrency
                MinE = EQS
            Case Tipus.tgInteger
                MinL = EQS
            Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                MinD = EQS
        End Select

        Select Case Signe
            Case SignoFiltre.tgMajorIgual
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) >= MinS Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) >= MinE Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) >= MinL Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) >= MinD Then A = True
                        Case Else
                            If GetField(NNreg, Operador, True) >= EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total \ Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgMenorIgual
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) <= MinS Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) <= MinL Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) <= MinE Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) <= MinD Then A = True
                        Case Else
                            If GetField(NNreg, Operador, True) <= EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total \ Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgIgual
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) = MinS Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) = MinL Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) = MinE Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) = MinD Then A = True
                        Case Else
                            If GetField(NNreg, Operador, True) = EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total \ Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgMajor
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) > MinS Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) > MinL Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) > MinE Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) > MinD Then A = True
                        Case Else
                            If GetField(NNreg, Operador, True) > EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total \ Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgMenor
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) < MinS Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) < MinL Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) < MinE Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) < MinD Then A = True
                        Case Else
                            If GetField(NNreg, Operador, True) < EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total / Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgLike
                ' Like matches the upper-cased field, read with False, against the trimmed
                ' pattern, so the wildcards *, ? and # in EQS apply.
                EQS = Trim(EQS)
                For Each MFi In NNregs
                    NNreg = MFi
                    A = False
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) Like EQS Then A = True
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) Like EQS Then A = True
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) Like EQS Then A = True
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) Like EQS Then A = True
                        Case Else
                            If UCase(GetField(NNreg, Operador, False)) Like EQS Then A = True
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total \ Limit)
                        End If
                    End If
                Next
            Case SignoFiltre.tgNoCoincide
                EQS = Trim(EQS)
                For Each MFi In NNregs
                    NNreg = MFi
                    ' A record is kept unless its field equals the trimmed EQS, which here is
                    ' compared directly rather than through the Min values.
                    A = True
                    Select Case D(Operador)
                        Case Tipus.tgShort
                            If GetShort(NNreg, Operador) = EQS Then A = False
                        Case Tipus.tgInteger
                            If GetInteger(NNreg, Operador) = EQS Then A = False
                        Case Tipus.tgSingle, Tipus.tgCurrency
                            If GetSingle(NNreg, Operador) = EQS Then A = False
                        Case Tipus.tgDouble, Tipus.tgDoubleAS, Tipus.tgIntegerH To Tipus.tgIntegerHR
                            If GetDouble(NNreg, Operador) = EQS Then A = False
                        Case Else
                            If GetField(NNreg, Operador, True) = EQS Then A = False
                    End Select
                    If A = True Then oNNregs.Add(NNreg)
                    If IsMuch Then
                        Total = Total + 1
                        If Total Mod Limit = 0 Then
                            RaiseEvent Progress(Total / Limit)
                        End If
                    End If
                Next
        End Select

        Return oNNregs

    End Function

    ''' <summary>
    ''' Applies a condition string such as A AND B OR C piece by piece, from left to right, each
    ''' piece refining NNregs. The connector after a piece decides how the next piece is applied:
    ''' AND sends it to FilterAndProcess and OR sends it to FilterOrProcess. The caller's Condition
    ''' decides for the first piece. Parametros and Condition are ByRef and are left changed.
    ''' </summary>
    Private Function FilterProcess(ByRef Parametros As String, ByRef NNregs As ArrayList, ByRef Condition As Integer) As ArrayList
        'Condition : 0-> OR, 1 -> AND
        Dim Subcadena As String
        Dim AND_P As Integer = InStr(Parametros, " AND ")
        Dim OR_P As Integer = InStr(Parametros, " OR ")

        Do
            ' This branch handles an OR that comes before a later AND; the next branch handles the
            ' reverse order. Mid with +3 or +4 starts at the connector's trailing space, which
            ' Trim removes.
            If AND_P > OR_P And OR_P <> 0 Then
                Subcadena = Trim(Left(Parametros, OR_P - 1))
                Parametros = Trim(Mid(Parametros, OR_P + 3))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(Subcadena, NNregs, "")
                Else
                    NNregs = FilterAndProcess(Subcadena, NNregs)
                End If
                Condition = 0
            ElseIf OR_P > AND_P And AND_P <> 0 Then
                Subcadena = Trim(Left(Parametros, AND_P - 1))
                Parametros = Trim(Mid(Parametros, AND_P + 4))
                If Condition = 0 Then
                    ' Under OR, the rest of the string is passed along only when the next
                    ' connector is AND; otherwise an empty string is passed.
                    NNregs = FilterOrProcess(Subcadena, NNregs, Parametros)
                Else
                    NNregs = FilterAndProcess(Subcadena, NNregs)
                End If
                Condition = 1
            ElseIf AND_P > 0 Then
                Subcadena = Trim(Left(Parametros, AND_P - 1))
                Parametros = Trim(Mid(Parametros, AND_P + 4))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(Subcadena, NNregs, Parametros)
                Else
                    NNregs = FilterAndProcess(Subcadena, NNregs)
                End If
                Condition = 1
            ElseIf OR_P > 0 Then
                Subcadena = Trim(Left(Parametros, OR_P - 1))
                Parametros = Trim(Mid(Parametros, OR_P + 3))
                If Condition = 0 Then
                    NNregs = FilterOrProcess(Subcadena, NNregs, "")
                Else
                    NNregs = FilterAndProcess(Subcadena, NNregs)
                End If
                Condition = 0
            Else
                Exit Do
            End If
            AND_P = InStr(Parametros, " AND ")
            OR_P = InStr(Parametros, " OR ")
        Loop

        ' With Condition 1 and A AND B OR C, A and then B go to FilterAndProcess. The OR after B
        ' sets Condition to 0, so this step sends C to FilterOrProcess.
        If Len(Parametros) > 0 Then
            If Condition = 0 Then
                NNregs = FilterOrProcess(Parametros, NNregs, "")
            Else
                NNregs = FilterAndProcess(Parametros, NNregs)
            End If
        End If
        Return NNregs
    End Function

End Class

' Provides keyed seeking, record navigation, field reading and writing, memo storage and in-place
' numeric increments for a file of fixed-length records. Seeks and most moves build a command in
' the shared text field, call Fabsp, then read the outcome from Erro and from NREG, the current
' record number that every field accessor uses. When m_FilterOn is set, navigation walks the Nregs
' array through FilterCount instead, and any string seek clears the filter. Field values are
' buffered in M_Fields while the edit mode is editing or adding, and reach disk only when Update
' runs, which then resets the mode. Memo fields hold a pointer into the FiMem file, where each
' text is stored as a length, a record number, a marker and the body.
Partial Public Class NSFile
    '  *********************************
    ' *      FICHEROS DE DATOS
    '  ***********************************


    ''' <summary>
    ''' Dates of 10 chars go through LFECHA and 8 chars through CFECHA. Other date lengths go
    ''' through LFECHA in their short date form. Parts are concatenated with no separator, so each
    ''' part must already have its full key width.
    ''' </summary>
    Public Function SeekKey(ByRef KeyValues As String(), Optional ByRef SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Integer
        ' busca pero no funciona con varios index por ser un solo indice el utilizado
        Dim keys As String = ""
        Dim i As Integer

        ' Builds one flat key from every part in order, so the result is the sum of the part
        ' lengths after date conversion.
        For i = 0 To UBound(KeyValues)
            If IsDate(KeyValues(i)) Then
                If Len(KeyValues(i)) = 10 Then
                    keys = keys & LFECHA(KeyValues(i))
                ElseIf Len(KeyValues(i)) = 8 Then
                    keys = keys & CFECHA(KeyValues(i))
                Else
                    ' Date-like parts of any other length are first parsed with CDate and
                    ' rewritten in short date form, then converted like the 10-character case.
                    keys = keys & LFECHA(CDate(KeyValues(i)).ToShortDateString)
                End If
            Else
                keys = keys & KeyValues(i)
            End If
        Next
        ' Delegates to the string overload, which pads the joined key and runs the seek; its Long
        ' result is narrowed to Integer here.
        Return SeekKey(keys, SeekOption)

    End Function

    Public Function SeekKey(ByRef KeyValues As String, Optional ByRef SeekOption As SeekEnum = SeekEnum.adseekfirsteq) As Long
        ' busca por valoeres de todos los indexs especialmente para para fechas================
        m_FilterOn = False

        SeekKey = 0
        Dim KEx As String = ""

        ' Before and After seeks use the key exactly as given, because adSeekBefore may already
        ' carry a full command path with backslashes; all other options pad the key.
        Select Case SeekOption
            Case SeekEnum.adSeekBefore, SeekEnum.adSeekAfter
                KEx = KeyValues
            Case Else
                If IsArray(KeyValues) Then
                Else
                    ' FixKey pads to the key width of the current index, so "abc" with a width of
                    ' 6 becomes "abc   ". A date-like key yields Nothing, which concatenates as an
                    ' empty key.
                    KEx = FixKey(KeyValues)
                End If
        End Select

        Select Case SeekOption
            Case SeekEnum.adseekfirsteq
                ' Every option leaves its outcome in Erro and NREG after Fabsp; the function
                ' returns the record number on success and 0 otherwise.
                text = "S\" & m_index & "\" & FI & "\" & KEx
                Fabsp()
                If Erro <> 0 Then
                    SeekKey = 0
                    NREG = 0
                Else
                    SeekKey = NREG
                End If

            Case SeekEnum.adSeekLastEQ
                text = "S\" & m_index & "\" & FI & "\" & KEx
                Fabsp()
                If Erro <> 0 Then
                    SeekKey = 0
                    NREG = 0
                Else
                    Dim TrueNreg As Integer
                    ' TrueNreg keeps the last record whose key still matched. NREG itself ends up
                    ' one step past it, on the first non-matching record or wherever the failing
                    ' step left it, so callers should use the return value.
                    TrueNreg = NREG

                    text = "N\" & FI
                    Fabsp()

                    ' Steps forward while no error is raised and the record's key equals the
                    ' padded search key. For three records with equal keys, the loop runs twice
                    ' and returns the third record.
                    Do Until Erro <> 0 Or GetOneKey() <> KEx
                        TrueNreg = NREG
                        text = "N\" & FI
                        Fabsp()
                    Loop

                    SeekKey = TrueNreg
                End If


            Case SeekEnum.adSeekAfterEQ
                text = "S\" & m_index & "\" & FI & "\" & KEx
                Fabsp()
                ' Error 12 from the initial command is followed by a single N step, and error 13
                ' is then treated as success, so NREG is accepted as the result.
                If Erro = 12 Then
                    text = "N\" & FI
                    Fabsp()
                End If
                If Erro = 13 Then
                    Erro = 0
                End If
                If Erro <> 0 Then
                    SeekKey = 0
                    NREG = 0
                Else
                    SeekKey = NREG
                End If

            Case SeekEnum.adSeekAfter
                ' The unpadded key is sent with the A command, and on failure the return value
                ' stays at the 0 set earlier.
                text = "A\" & KEx
                Fabsp()

                If Erro = 0 Then
                    SeekKey = NREG
                Else
                    NREG = 0
                End If

            Case SeekEnum.adSeekBeforeEQ
                text = "S\" & m_index & "\" & FI & "\" & KEx
                Fabsp()
                ' Errors 12 and 15 are both treated as success here, so whatever record NREG holds
                ' after the command is returned.
                If Erro = 12 Then
                    Erro = 0
                End If
                If Erro = 15 Then
                    Erro = 0
                End If
                If Erro <> 0 Then
                    SeekKey = 0
                    NREG = 0
                Else
                    SeekKey = NREG
                End If

            Case SeekEnum.adSeekBefore
                If InStr(KEx, "\") = 0 Then ' trata siempre pasar clave completa
                    ' Builds the same index\record\file\key layout that GetSpecialSeekKeys
                    ' produces, with 999999 in the record slot; a key that already contains a
                    ' backslash is sent unchanged.
                    KEx = m_index & "\999999\" & FI & "\" & KEx 'VALOR MAS ALTO
                End If
                text = "E\" & KEx
                Fabsp()
                If Erro = 0 Then
                    SeekKey = NREG
                Else
                    NREG = 0
                End If

        End Select

    End Function
    ''' <summary>
    ''' Captures the current position as index, record number, file number and current key joined by
    ''' backslashes; MovePrevious later sends it back with the E command. It returns Nothing when
    ''' there is no current record.
    ''' </summary>
    Public Function GetSpecialSeekKeys() As String
        If NREG > 0 Then
            Return "" & m_index & "\" & NREG & "\" & FI & "\" & GetOneKey()
        Else
            Return Nothing
        End If
    End Function

    Private Function FixKey(ByRef KeyValue As String) As String
        If IsDate(KeyValue) Then Return Nothing

        ' Pads only to the right, so a key longer than KeyLen is passed through at full length.
        Return KeyValue.PadRight(KeyLen(m_index))
    End Function

    Private Sub unLockfield(ByRef NNreg As Integer, Optional ByRef FromField As Integer = 0, Optional ByRef ToField As Integer = 0)
        Dim Reghasta As Integer
        Dim regDesde As Integer
        Dim wFieldFrom As Integer
        Dim wFieldTo As Integer
        Dim i As Integer
        'FieldDesde & hasta

        If FromField = 0 Then
            wFieldFrom = 1
            wFieldTo = TP
        Else
            If ToField = 0 Then
                wFieldFrom = FromField
                wFieldTo = FromField
            Else
                wFieldFrom = FromField
                wFieldTo = ToField
            End If
        End If

        On Error GoTo errand
        ' The byte range runs from the start of FromField to just before field ToField+1 in record
        ' NNreg. With REGLEN 100, NNreg 3, O(from) 10 and O(to+1) 18, it is bytes 211 to 218.
        regDesde = (CInt(NNreg) - 1) * REGLEN + 1 + O(wFieldFrom)
        Reghasta = (CInt(NNreg) - 1) * REGLEN + O(wFieldTo + 1)
        Unlock(FI, regDesde, Reghasta)

        Exit Sub
errand:
        ' Resume retries the failing statement, counting attempts in i; after 500 failures the
        ' error is raised again as 50224 with the original description.
        i = i + 1
        If i > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume

    End Sub
    ''' <summary>
    ''' Writes the buffered values to disk. In edit mode only fields flagged in M_FieldEdited are
    ''' written; in add mode ins does the work. The mode is reset to none on every path.
    ''' </summary>
    Public Sub Update()
        ' si la operacion es Edit, transfiere positio a los campos, en caso de Addnew se hace la transferencia durante su ejecucion:
        Select Case M_EditMode
            Case [Global].MEditMode.adEditInProgress ' Editing
                Dim tempNreg As Long
                Dim i As Integer
                Dim j As Integer
                Dim Valor As String = ""

                ' NREG is put back to this saved record before each field write, so every field
                ' goes to the record being edited whatever the previous step left in NREG.
                tempNreg = NREG
                For i = 1 To TP
                    If M_FieldEdited(i) Then

                        If M_IsIndex(i) Then
                            ' Changing an indexed field can move the record within its index, so
                            ' the current seek key is saved and MustRestorePosition makes the next
                            ' MovePrevious return to it.
                            SavePosition = GetSpecialSeekKeys()
                            MustRestorePosition = True
                            NREG = tempNreg
                            j = D(i)
                            Select Case j
                                Case 5 ' fecha en formato yymmdd
                                    ' Indexed fields go through UpdateField, which calls ChangeKey
                                    ' before the plain write.
                                    UpdateField(FI, NREG, i, CorFecha(M_Fields(i)))
                                Case Else
                                    UpdateField(FI, NREG, i, M_Fields(i))
                            End Select
                        Else
                            NREG = tempNreg
                            Select Case D(i)
                                Case 1 'Integer
                                    PutShort(NREG, i, CShort(M_Fields(i)))
                                Case 2, 6 ' SINGLE Float Float IEEE
                                    PutSingle(NREG, i, M_Fields(i))
                                Case 3, 7, 80 To 85 ' Double 7 es un formato de 3 flotantes IEEE de 8 bytes truncado a 4
                                    PutDouble(NREG, i, M_Fields(i))
                                Case 4
                                    PutInteger(NREG, i, CInt(M_Fields(i)))
                                Case 5 ' fecha en formato yymmdd
                                    PutField(NREG, i, CorFecha(M_Fields(i)))
                                Case 62
                                    ' Memo values go through UpdateMemo, which rewrites the text
                                    ' in FiMem and may store a new pointer in the field.
                                    UpdateMemo(NREG, i, M_Fields(i))
                                Case 21
                                    ' The encrypted form takes two chars per trimmed input char
                                    ' plus a key char, and must fit the field width. Example:
                                    ' width 20 allows 9 chars.
                                    If Len(Trim(M_Fields(i))) * 2 + 1 > E(i) Then
                                        Err.Raise(55555, , "Password demasiado grande")
                                    End If
                                    PutField(NREG, i, Kripto(M_Fields(i)))
                                Case 65
                                    PutDateTime(NREG, i, M_Fields(i))
                                Case Else
                                    PutField(NREG, i, M_Fields(i))
                            End Select
                        End If

                    End If
                Next

            Case [Global].MEditMode.adEditAdd
                ins()
        End Select
        M_EditMode = [Global].MEditMode.adEditNone
    End Sub

    ''' <summary>
    ''' Normalises a date string by its length: 6 characters are passed through CFECHA twice, 8
    ''' once, 10 through LFECHA. Any other length, including empty, gives an empty string.
    ''' </summary>
    Private Function CorFecha(ByVal Fecha As String) As String
        Select Case Len(Fecha)
            Case 6
                Return CFECHA(CFECHA(Fecha))
            Case 8
                Return CFECHA(Fecha)
            Case 10
                Return LFECHA(Fecha)
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Appends a memo block at the end of FiMem and stores its 1-based start position in the field;
    ''' empty or all-blank text stores pointer 0 and writes nothing.
    ''' </summary>
    Private Sub PutMemo(ByRef xNreg As Integer, ByRef Campo As Integer, ByRef Texto As String)
        Dim ptr As Integer, Needed As Integer

        Texto = Trim(Texto)

        Needed = Len(Texto)
        If Needed > 0 Then

            ' The memo file is locked so that the end position taken from LOF stays valid while
            ' the block is written.
            Lock(FiMem)
            ptr = LOF(FiMem) + 1
            Seek(FiMem, ptr)
            FilePut(FiMem, Needed)
            FilePut(FiMem, xNreg)
            FilePut(FiMem, Chr(255))
            FilePut(FiMem, Texto, , False)
            Unlock(FiMem)
        Else
            ptr = 0
        End If
        PutInteger(xNreg, Campo, ptr)

    End Sub
    ''' <summary>
    ''' Rewrites a memo in place when the new text fits within the old block's recorded length,
    ''' otherwise blanks the old block and appends a new one. With an old length of 40, text of 25
    ''' stays in place and text of 50 is appended.
    ''' </summary>
    Private Sub UpdateMemo(ByRef xNreg As Long, ByRef Campo As Integer, ByRef Texto As String)
        Dim ptr As Integer, Needed As Integer, Anterior As Integer
        Dim z As Integer
        Dim byt As Byte
        Dim s As String

        ptr = GetLong(xNreg, Campo)
        Anterior = 0
        byt = 0
        If ptr > 0 Then
            Seek(FiMem, ptr)
            FileGet(FiMem, Needed)
            ' The old block's length and record-number slots are overwritten with zero, and the
            ' marker and body with zero characters, before PutMemo writes the new block and
            ' updates the field's pointer.
            If Needed < Len(Texto) Then
                Seek(FiMem, ptr)
                FilePut(FiMem, z)
                FilePut(FiMem, z)
                FilePut(FiMem, CChar(Chr(0)))
                s = New String(CChar(Chr(0)), Needed)
                FilePut(FiMem, s, , False)
                PutMemo(xNreg, Campo, Texto)
            Else
                Needed = Len(Texto)
                Seek(FiMem, ptr)
                ' The header is rewritten with the new, shorter length, so later reads return only
                ' the new text even though the block keeps its old size.
                FilePut(FiMem, Needed)
                FilePut(FiMem, CInt(xNreg))
                FilePut(FiMem, Chr(255))
                FilePut(FiMem, Texto, , False)
            End If
        Else
            PutMemo(xNreg, Campo, Texto)
        End If
    End Sub

    Private Function GetMemo(ByVal xNreg As Integer, ByVal Campo As Integer) As String
        Dim ptr As Integer, Needed As Integer
        Dim z As Integer
        Dim byt As Byte
        Dim Texto As String

        ptr = GetLong(xNreg, Campo)
        ' A pointer past the end of FiMem gives Nothing; a pointer of 0 also ends with Nothing,
        ' since the function then returns no value.
        If ptr > LOF(FiMem) Then Return Nothing

        If ptr > 0 Then
            Seek(FiMem, ptr)
            FileGet(FiMem, Needed)
            ' The record number and marker byte are read only to move past them; the body is read
            ' as exactly Needed characters.
            FileGet(FiMem, z)
            FileGet(FiMem, byt)
            Texto = Space(Needed)
            FileGet(FiMem, Texto, , False)
            Return Texto
        End If

    End Function

    Private Sub UpdateField(ByRef FI As Integer, ByVal NNreg As Long, ByRef IndexField As Integer, ByRef NewString As String)
        '        acceso directo a un field sin necesidad de actualizar todo el registro
        '        funciona solo para fields no traducidos y no encriptados
        ChangeKey(IndexField, NewString)
        ' ChangeKey runs before the new value is written into the record.
        PutField(NNreg, IndexField, NewString)
    End Sub

    Public Sub MoveLast()
        If m_FilterOn Then
            ' Filter positions are 1-based, with the last entry at UBound(Nregs); an empty filter
            ' sets NREG to 0 and Erro to 15.
            FilterCount = UBound(Nregs)
            If FilterCount > 0 Then

                NREG = Nregs(FilterCount)
                Erro = 0
            Else
                NREG = 0
                Erro = 15
            End If
        Else
            text = "L\" & m_index & "\" & FI
            Fabsp()

        End If
    End Sub

    Public Sub MovePrevious()
        If m_FilterOn Then
            ' At the first filtered position the move sets Erro to 13 and leaves FilterCount and
            ' NREG unchanged.
            If FilterCount > 1 Then
                FilterCount = FilterCount - 1
                NREG = Nregs(FilterCount)
            Else
                Erro = 13
            End If
        Else
            ' After Update changed an indexed field, the first backward move returns to the saved
            ' seek key instead of stepping back, then clears the flag.
            If MustRestorePosition Then
                text = "E\" & SavePosition
                Fabsp()
                MustRestorePosition = False
            Else
                text = "P\" & FI
                Fabsp()
            End If

        End If
    End Sub

    Public ReadOnly Property RecordCount() As Integer
        Get
            If m_FilterOn Then
                RecordCount = UBound(Nregs)
            Else
                ' Without a filter, the count is the file length divided by the record length,
                ' rounded.
                RecordCount = Math.Round(LOF(FI) / REGLEN)
            End If
        End Get
    End Property
    Public ReadOnly Property FieldCount() As Integer
        Get
            FieldCount = TP - 0
        End Get
    End Property


    Public Sub CloseDB()
        FileClose(FI)
        ' The memo file is closed only when a file number is set, and that number is then cleared
        ' so a second close skips it.
        If FiMem > 0 Then
            FileClose(FiMem)
            FiMem = 0
        End If
        ' Fabsp is sent the K command after the files are closed, and IsOpened is cleared last.
        text = "K"
        Fabsp()


        IsOpened = False
    End Sub

    Public Property Fields(ByVal FieldName As String) As String
        Get

            ' Both accessors resolve the name with GetFieldNo and delegate to the numbered
            ' property.
            Return Fields(GetFieldNo(FieldName))
        End Get
        Set(ByVal Value As String)

            Fields(GetFieldNo(FieldName)) = Value
        End Set
    End Property

    Public Property [Fields](ByVal FieldNo As Integer) As String
        Get
            ' esta funcion provee por default, dos posibilidades:
            ' index de tipo juliano
            ' index de tipo yymmdd
            Select Case M_EditMode
                ' With no edit in progress, values are read from the record at NREG each time; in
                ' edit or add mode the buffered M_Fields value is returned instead, even for
                ' fields not yet assigned.
                Case 0
                    If NREG = 0 Then
                        Fields = Nothing
                    Else
                        If FieldNo < 1 Then Return Nothing
                        Select Case D(FieldNo)
                            Case 1
                                Fields = CStr(GetShort(NREG, FieldNo))
                            Case 4
                                Fields = CStr(GetLong(NREG, FieldNo))
                            Case 2, 6
                                Fields = CStr(GetSingle(NREG, FieldNo))
                            Case 3, 7, 80 To 85
                                Fields = CStr(GetDouble(NREG, FieldNo))
                            Case 5
                                Fields = CFECHA(GetField(NREG, FieldNo, False))
                            Case 62
                                Fields = GetMemo(NREG, FieldNo)
                            Case 21
                                Fields = UnKripto(Trim(GetField(NREG, FieldNo, False)))
                            Case 65
                                Fields = GetDateTime(NREG, FieldNo)
                            Case Else
                                Fields = GetField(NREG, FieldNo, False)
                        End Select
                    End If
                Case Else
                    Fields = M_Fields(FieldNo)
            End Select
        End Get
        Set(ByVal Value As String)
            If FieldNo < 1 Then Return

            Select Case M_EditMode
                ' Editing needs a current record, and each assignment is flagged so that Update
                ' writes only those fields.
                Case [Global].MEditMode.adEditInProgress ' Editing ===========================================================
                    If NREG = 0 Then
                        Err.Raise(50201, , "No hay un registro activo para editar")
                    Else
                        M_Fields(FieldNo) = Value
                        M_FieldEdited(FieldNo) = True
                    End If
                Case [Global].MEditMode.adEditAdd ' AddNew

                    ' In add mode values are only buffered, without edit flags; Update passes the
                    ' work to ins.
                    M_Fields(FieldNo) = Value

                Case Else
                    Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
            End Select
        End Set
    End Property

    Public ReadOnly Property FieldName(ByVal Number As Integer) As String
        Get
            ' Only the upper bound is checked; numbers up to TP are looked up directly in
            ' FieldNames.
            If Number <= TP Then
                Return FieldNames(Number)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    Public ReadOnly Property TableDescripcion() As String
        Get
            Return m_TableDescripcion
        End Get
    End Property

    ''' <summary>
    ''' Adds AddValue to a field of the current record under a lock on that field's byte range only,
    ''' using the same range formula as unLockfield. The function returns no value of its own.
    ''' </summary>
    Public Function AddToField(ByRef FieldN As String, ByRef AddValue As Double) As Double

        Dim FieldNo As Integer
        Dim Reghasta, regDesde As Integer, j As Integer
        Dim Bloqueado As Boolean
        FieldNo = GetFieldNo(FieldN)

        On Error GoTo ErrAddfield
        regDesde = (NREG - 1) * REGLEN + 1 + O(FieldNo)
        Reghasta = (NREG - 1) * REGLEN + O(FieldNo + 1)
        Lock(FI, regDesde, Reghasta)
        Bloqueado = True

        Select Case D(FieldNo)
            Case 1 'integer2
                PutShort(NREG, FieldNo, CShort(GetShort(NREG, FieldNo) + CShort(AddValue)))
            Case 4 'integer4
                PutInteger(NREG, FieldNo, CInt(GetInteger(NREG, FieldNo) + CInt(AddValue)))

            Case 2, 6 ' SINGLE Float IEEE
                PutSingle(NREG, FieldNo, CSng(GetSingle(NREG, FieldNo) + CSng(AddValue)))
            Case 3, 7, 80 To 85 ' Double 7 es un formato de 3 flotantes IEEE de 8 bytes truncado a 4
                PutDouble(NREG, FieldNo, CDbl(GetDouble(NREG, FieldNo) + CDbl(AddValue)))
            Case Else
                ' Fields outside the numeric cases are read as text, parsed with Val, increased,
                ' and written back with Str, which puts a leading space before non-negative
                ' numbers.
                PutField(NREG, FieldNo, Str(Val(GetField(NREG, FieldNo, False)) + AddValue))
        End Select
        Unlock(FI, regDesde, Reghasta)
fin:
        Exit Function
ErrAddfield:
        ' The handler resumes the failing statement, so a lock that keeps failing is retried up to
        ' 500 times; after that the range is unlocked if it was locked, and error 50223 is raised.
        j = j + 1
        If j > 500 Then
            If Bloqueado Then Unlock(FI, regDesde, Reghasta)
            Err.Raise(50223, , Err.Description & "  intentando bloquear registro")
            Resume fin
        End If
        Resume

    End Function
    Public Function AddToKField(ByRef Field As Integer, ByRef AddValue As Double, ByRef Offset As Integer) As Double


        Dim Reghasta, regDesde As Integer, j As Integer
        Dim fieldNo As Integer
        Dim Bloqueado As Boolean

        ' The target field number is t(Field) plus Offset; apart from this, it works like
        ' AddToField.
        fieldNo = t(Field) + Offset
        On Error GoTo ErrAddfield
        regDesde = (NREG - 1) * REGLEN + 1 + O(fieldNo)
        Reghasta = (NREG - 1) * REGLEN + O(fieldNo + 1)
        Lock(FI, regDesde, Reghasta)
        Bloqueado = True

        Select Case D(fieldNo)
            Case 3, 7, 80 To 85 ' Double 7 es un formato de 3 flotantes IEEE de 8 bytes truncado a 4
                PutDouble(NREG, fieldNo, CDbl(GetDouble(NREG, fieldNo) + CDbl(AddValue)))
            Case 1 'integer2
                PutShort(NREG, fieldNo, CShort(GetShort(NREG, fieldNo) + CShort(AddValue)))
            Case 4 'integer4
                PutInteger(NREG, fieldNo, CInt(GetInteger(NREG, fieldNo) + CInt(AddValue)))
            Case 2, 6 ' SINGLE Float IEEE
                PutSingle(NREG, fieldNo, CSng(GetSingle(NREG, fieldNo) + CSng(AddValue)))
            Case Else
                PutField(NREG, fieldNo, Str(Val(GetField(NREG, fieldNo, False)) + AddValue))
        End Select
        Unlock(FI, regDesde, Reghasta)
fin:
        Exit Function
ErrAddfield:
        j = j + 1
        If j > 500 Then
            If Bloqueado Then Unlock(FI, regDesde, Reghasta)
            Err.Raise(50223, , Err.Description & "  intentando bloquear registro")
            Resume fin
        End If
        Resume

    End Function



    Public Property Position() As Integer
        Get
            If m_FilterOn Then
                Position = FilterCount
            Else
                Position = NREG
            End If
        End Get
        Set(ByVal Value As Integer)
            ' With a filter, Value is a 1-based filter position mapped through Nregs; a value past
            ' the end sets NREG to 0 and leaves FilterCount unchanged. Without a filter, Value is
            ' taken directly as the record number.
            If m_FilterOn Then
                If Value <= UBound(Nregs) Then
                    FilterCount = Value
                    NREG = Nregs(FilterCount)
                Else
                    NREG = 0
                End If
            Else
                NREG = Value
            End If
        End Set
    End Property

End Class

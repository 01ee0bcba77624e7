' Describes a table from its descriptor file, opens its data, memo and key files, and reads field
' values straight out of fixed-length binary records. file() parses the descriptor into shared
' arrays: type D, width CC, byte offset O, the key-number-to-field map t, and key parts C1/C2/C3.
' The Get* readers, KField and DEL all use those arrays. Index commands go through Fabsp: the
' command string is put in text, and the result comes back in NREG and Erro. The public methods
' MoveFirst, MoveNext and KField therefore need OpenFile to have run first.
Imports System
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Partial Public Class NSFile
#Region "Property miembro privado"


#End Region
#Region "Property miembro protegido"
#End Region

#Region "Property miembro público"
#Region "generic"
    ''' <summary>
    ''' Maps a key field number through t, plus Offset, to a field index. In adEditNone mode the
    ''' getter reads the current record NREG from disk. In any other mode it returns the edit
    ''' buffer, so values set since Edit or AddNew are what callers see. Example: if t(3) = 5 and
    ''' Offset = 1, field 6 is used.
    ''' </summary>
    Public Property KField(ByVal FieldNo As Integer, Optional ByVal Offset As Integer = 0) As String
        Get
            Dim Result As String
            ' t has slots 0 to 99, and unassigned slots hold 0, so an unmapped FieldNo gives just
            ' Offset.
            Dim FieldIdx As Integer = t(FieldNo) + Offset
            Select Case M_EditMode
                Case MEditMode.adEditNone
                    ' A record number of 0 means no current record, so Nothing is returned rather
                    ' than reading position zero.
                    If NREG = 0 Then
                        Return Nothing
                    End If
                    ' The type codes match the widths set in file(): 1 is a 2-byte Short, 2 and 6
                    ' are 4-byte Singles, 3, 7 and 80 to 85 are 8-byte Doubles, and 4 is a 4-byte
                    ' Integer. Type 5 is 6 characters formatted by CFECHA, 21 is trimmed text
                    ' passed to UnKripto, and 62 is looked up through GetMemo. All other types are
                    ' raw text of the field's width.
                    Select Case D(FieldIdx)
                        Case 1
                            Result = CStr(GetShort(NREG, FieldIdx))
                        Case 2, 6
                            Result = CStr(GetSingle(NREG, FieldIdx))
                        Case 3, 7, 80 To 85
                            Result = CStr(GetDouble(NREG, FieldIdx))
                        Case 4
                            Result = CStr(GetLong(NREG, FieldIdx))
                        Case 5
                            Result = CFECHA(GetField(NREG, FieldIdx))
                        Case 21
                            Result = UnKripto(Trim(GetField(NREG, FieldIdx)))
                        Case 62
                            Result = GetMemo(CInt(NREG), FieldIdx)
                        Case 65
                            Result = CStr(GetDateTime(NREG, FieldIdx))
                        Case Else
                            Result = GetField(NREG, FieldIdx)
                    End Select
                Case Else
                    Result = M_Fields(FieldIdx)
            End Select
            Return Result
        End Get
        Set(ByVal Value As String)
            Dim FieldIdx As Integer = t(FieldNo) + Offset
            ' An index of 0, such as an unmapped key number with no offset, is ignored silently
            ' instead of raising.
            If FieldIdx = 0 Then Exit Property
            If FieldIdx < 1 Or FieldIdx > TP Then
                Err.Raise(50202, , "El campo " & FieldIdx & " de la clave " & FieldNo & " está fuera de rango")
            Else
                Select Case M_EditMode
                    ' Only in-progress edits flag the field as changed, and they need a current
                    ' record. AddNew values are stored without a flag.
                    Case MEditMode.adEditInProgress
                        If NREG = 0 Then
                            Err.Raise(50201, , "No hay un registro activo para editar")
                        Else
                            M_Fields(FieldIdx) = Value
                            M_FieldEdited(FieldIdx) = True
                        End If
                    Case MEditMode.adEditAdd
                        M_Fields(FieldIdx) = Value
                    Case Else
                        Err.Raise(50200, , "No se puede poner un valor en un Field sin antes dar un comando de Edit o AddNew")
                End Select
            End If
        End Set
    End Property
#End Region
#Region "Properties Estaticas"
#End Region
#Region "Funciones"
    ''' <summary>
    ''' Builds the table layout from the descriptor and opens the data file. With IND = 1 it also
    ''' opens the key file, and it rebuilds the key file when that file is missing or empty. A
    ''' successful rebuild leaves Erro = 22 for OpenFile to act on. An empty data file leaves Erro =
    ''' 15.
    ''' </summary>
    Private Sub file(ByRef FI As Integer, ByVal FiName As String, ByVal IND As Integer, Optional ByVal FileToOpen As String = "", Optional ByVal Access As OpenAccess = OpenAccess.Default)
        Dim MustRebuild, HasMemo As Boolean
        ' An empty table directory falls back to VariosIdx.TableDir(), and a trailing backslash is
        ' added so the paths below can be joined directly.
        If m_TableDir = "" Then m_TableDir = VariosIdx.TableDir()
        If Right(m_TableDir, 1) <> "\" Then m_TableDir &= "\"
        If ExtensionTablas = "" Then
            ExtensionTablas = ".nsa"
            ExtensionClaves = ".nsc"
            ExtensionDatos = ".nsd"
        End If
        Dim DescFile As Integer = FreeFile()
        m_TableName = FiName
        ' A missing descriptor opened for binary read shows up as length 0, which is reported as a
        ' nonexistent table.
        FileOpen(DescFile, m_TableDir & FiName & ExtensionTablas, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        If LOF(DescFile) = 0 Then
            FileClose(DescFile)
            Err.Raise(50100, , "Error fatal: La tabla " & FiName & " no existe")
        Else
            ' FreeFile is called while DescFile is still open, so a newly allocated FI is a
            ' different number.
            If FI = 0 Then FI = FreeFile()
            Dim Header As String = Space(4000)
            FileGet(DescFile, Header)
            Dim NumFields, FieldPos, Idx, Pos As Integer
            Dim KeyFile As String
            Dim Ch, KeyField, KeyNo As Integer
            Dim UsedKey() As Boolean
            ' Header layout: the field count is in characters 1-2 and the description in 9-31.
            ' Slots of 33 characters follow, and the slot for index Idx starts at Idx*33+1, so
            ' field 1 starts at 34.
            NumFields = CAS(Mid(Header, 1, 2))
            FieldPos = 0
            TP = NumFields
            ReDim c(NumFields)
            ReDim CC(NumFields)
            ReDim D(NumFields)
            ReDim E(NumFields)
            ReDim O(NumFields + 1)
            ReDim t(99)
            ReDim M_Fields(NumFields)
            ReDim M_IsIndex(NumFields)
            ReDim m_IsPrimaryIndex(NumFields)
            ReDim M_FieldEdited(NumFields)
            ReDim FieldNames(NumFields)
            ReDim UsedKey(10)
            FieldPos = 0
            m_TableDescripcion = Trim(Mid(Header, 9, 23))
            For Idx = 1 To NumFields
                ' Within a field slot, +4 holds the declared width E, +6 the type D, +8 the
                ' 23-character name, and +31 the key number stored in t.
                Pos = Idx * 33 + 1
                D(Idx) = CAS(Mid(Header, Pos + 6, 2))
                E(Idx) = CAS(Mid(Header, Pos + 4, 2))
                ' The on-disk width CC comes from the type, and only unlisted types use the
                ' declared width E. The memo type stores a 4-byte value and requests the memo
                ' file.
                Select Case D(Idx)
                    Case 1
                        CC(Idx) = 2
                    Case 2, 4, 6
                        CC(Idx) = 4
                    Case 3, 7, 80 To 85
                        CC(Idx) = 8
                    Case 5
                        CC(Idx) = 6
                    Case 62
                        CC(Idx) = 4
                        HasMemo = True
                    Case Else
                        CC(Idx) = E(Idx)
                End Select
                c(Idx) = Space(CC(Idx))
                ' Offsets are running sums. Example: widths 2, 6 and 10 give O = 0, 2, 8 and a
                ' record length REGLEN of 18.
                O(Idx) = FieldPos
                FieldPos = FieldPos + CC(Idx)
                t(CAS(Mid(Header, Pos + 31, 2))) = Idx
                FieldNames(Idx) = UCase(Trim(Mid(Header, Pos + 8, 23)))
            Next
            O(NumFields + 1) = FieldPos
            REGLEN = FieldPos
            ReDim KeyLen(10)
            ReDim CMCLAVEN(10)
            NuCla = 0
            ' Key definitions fill up to 30 slots after the fields, and only slots marked "I"
            ' count. Within a slot, +1 is the key digit, +2 the field (0 means resolve it through
            ' t using +31), +4 the start and +6 the length.
            For Idx = TP + 1 To TP + 30
                Pos = Idx * 33 + 1
                If UCase(Mid(Header, Pos, 1)) = "I" Then
                    KeyField = CAS(Mid(Header, Pos + 2, 2))
                    If KeyField = 0 Then
                        KeyField = t(CAS(Mid(Header, Pos + 31, 2)))
                    End If
                    M_IsIndex(KeyField) = True
                    ' The key digit becomes a number through its character code, and UsedKey and
                    ' KeyLen hold entries 0 to 10.
                    KeyNo = Asc(Mid(Header, Pos + 1, 1)) - 48
                    ' Only the first field listed for each key number gets that number in
                    ' m_IsPrimaryIndex.
                    If Not UsedKey(KeyNo) Then
                        m_IsPrimaryIndex(KeyField) = KeyNo
                        UsedKey(KeyNo) = True
                    End If
                    ' CMCLAVEN counts the parts of each key, and C1, C2 and C3 keep each part's
                    ' field, start and length in order. NuCla ends up as the highest key number
                    ' seen.
                    CMCLAVEN(KeyNo) = CMCLAVEN(KeyNo) + 1
                    C1(KeyNo, CMCLAVEN(KeyNo)) = KeyField
                    C2(KeyNo, CMCLAVEN(KeyNo)) = CAS(Mid(Header, Pos + 4, 2))
                    C3(KeyNo, CMCLAVEN(KeyNo)) = CAS(Mid(Header, Pos + 6, 2))
                    If KeyNo > NuCla Then NuCla = KeyNo
                    KeyLen(KeyNo) = KeyLen(KeyNo) + (C3(KeyNo, CMCLAVEN(KeyNo)) - C2(KeyNo, CMCLAVEN(KeyNo)) + 1)
                End If
            Next
            ' Closing FI here lets a handle that is being reused be opened again below.
            FileClose(DescFile, FI)
            ' An explicit path is opened as given, and IND is forced to 0, so no key file or memo
            ' file is opened for it.
            If Len(FileToOpen) > 0 Then
                IND = 0
                FileOpen(FI, FileToOpen, OpenMode.Binary, Access, OpenShare.Shared)
            Else
                FileOpen(FI, Direc & FiName & Comun & ExtensionDatos, OpenMode.Binary, Access, OpenShare.Shared)
                ' The memo file is opened only when a type 62 field was found, after closing the one
                ' a previous call opened.
                If HasMemo Then
                    If FiMem > 0 Then FileClose(FiMem)
                    FiMem = FreeFile()
                    FileOpen(FiMem, Direc & FiName & Comun & ".nsw", OpenMode.Binary, Access, OpenShare.Shared)
                End If
            End If
            ' The open command has the form "/O/keyfile/FI/access". If it fails, a missing key
            ' file (FileLen throws) or an empty one triggers a rebuild. Any other failure raises
            ' 50102.
            If IND = 1 Then
                text = "/O/" & Direc & FiName & Comun & ExtensionClaves & "/" & FI & "/" & CInt(Access)
                Fabsp()
                If Erro <> 0 Then
                    Try
                        If FileLen(Direc & FiName & Comun & ExtensionClaves) = 0 Then
                            MustRebuild = True
                        End If
                    Catch ex As Exception
                        MustRebuild = True
                    End Try
                    ' Any other open error is reported, raised outside the Try so it is not caught there.
                    If Not MustRebuild Then Err.Raise(50102, , "Error indexados " & Erro & "  " & text)
                End If
            End If
            File_Name = FiName
            ' A rebuild closes the data and memo files and sends a create command carrying
            ' GetClaveData's "maxlen/keys" and the file number. Str(FI) gives that number a
            ' leading space.
            If MustRebuild Then
                FileClose(FI)
                If FiMem > 0 Then
                    FileClose(FiMem)
                    FiMem = 0
                End If
                KeyFile = Direc & FiName & Comun & ExtensionClaves
                text = "/C/" & KeyFile & "/" & GetClaveData() & "/A/" & Str(FI)
                Fabsp()
                ' For error 23, a path containing any character with a code above 92, such as a
                ' lowercase letter, raises 50103. Otherwise 50104 is raised.
                If Erro = 23 Then
                    For Ch = 1 To Len(text)
                        If Asc(Mid(text, Ch, 1)) > 92 Then
                            Err.Raise(50103, , Direc & FiName & Comun & ExtensionClaves)
                            Exit Sub
                        End If
                    Next
                    Err.Raise(50104, , Err.Description)
                ElseIf Erro <> 0 Then
                    Err.Raise(50228, , "Error indexados: " & Str(Erro) & text)
                Else
                    ' After a successful create, only the data file is reopened, with default
                    ' access. FiMem stays 0, and Erro = 22 tells OpenFile to reset and call file()
                    ' again.
                    FileClose(FI)
                    FileOpen(FI, Direc & FiName & Comun & ExtensionDatos, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
                    Erro = 22
                End If
            Else
                ' 15 is the same code MoveFirst uses when there is no record.
                If LOF(FI) = 0 Then Erro = 15
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the longest key, summed over its parts' C3 lengths, then "/" and the key count.
    ''' Example: key 1 with parts of 4 and 6 and key 2 with one part of 8 gives "10/2".
    ''' </summary>
    Private Function GetClaveData() As String
        Dim MaxLen As Integer = 0
        Dim Total, KeyNo, Part As Integer
        For KeyNo = 1 To NuCla
            Total = 0
            For Part = 1 To CMCLAVEN(KeyNo)
                Total = Total + C3(KeyNo, Part)
            Next
            If Total > MaxLen Then MaxLen = Total
        Next
        Return MaxLen & "/" & NuCla
    End Function

    ''' <summary>
    ''' Builds the value of key m_index for the current record by joining, for each part, C3
    ''' characters of field C1 starting at C2. With no parts it returns Nothing.
    ''' </summary>
    Private Function GetOneKey() As String
        Dim Key As String = Nothing
        Dim Part As Integer
        For Part = 1 To CMCLAVEN(m_index)
            Key = Key & Mid(GetField(NREG, C1(m_index, Part)), C2(m_index, Part), C3(m_index, Part))
        Next
        Return Key
    End Function

    Public Sub MoveFirst()
        ' The filtered list Nregs starts at index 1, so an upper bound above 0 means at least one
        ' record.
        If m_FilterOn Then
            If UBound(Nregs, 1) > 0 Then
                FilterCount = 1
                NREG = Nregs(1)
                Erro = 0
            Else
                FilterCount = 0
                NREG = 0
                Erro = 15
            End If
        Else
            ' Otherwise a first-record command goes through Fabsp. Codes 15 and 16 both become 15
            ' (no record), and any other code is raised using the code itself as the error number.
            text = "F\" & m_index & "\" & FI
            Fabsp()
            Select Case Erro
                Case 0
                Case 15, 16
                    Erro = 15
                Case Else
                    Err.Raise(Erro, , "Error Indexados " & Erro)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The file number is allocated once per instance and reused on later opens after closing it.
    ''' Returns Erro: 0 on success, 15 for an empty data file, and 22 if the second attempt also
    ''' rebuilt.
    ''' </summary>
    Public Function OpenFile(ByVal FileName As String, Optional ByVal TableDirectory As String = "", Optional ByVal Access As OpenAccess = OpenAccess.Default, Optional ByVal DateWithCero As Boolean = False) As Integer
        If IsOpened Then
            FileClose(FI)
        Else
            FI = FreeFile()
            IsOpened = True
        End If
        ' The optional default "" is not Nothing, so this branch runs unless Nothing is passed.
        ' The "T\" command then gets the empty value, while file() substitutes
        ' VariosIdx.TableDir().
        If Not IsNothing(TableDirectory) Then
            m_TableDir = TableDirectory
            text = "T\" & m_TableDir
            Fabsp()
        Else
            m_TableDir = VariosIdx.TableDir()
            text = "T\" & m_TableDir
            Fabsp()
        End If
        DateWCero = DateWithCero
        ' The path is split at the last backslash, then 5 characters of table name and 2 of Comun.
        ' Example: "C:\d\ABCDE01" gives Direc "C:\d\", table "ABCDE" and Comun "01", so the data
        ' file is "C:\d\ABCDE01.nsd".
        Direc = Left(FileName, InStrRev(FileName, "\"))
        Comun = Mid(FileName, Len(Direc) + 6, 2)
        file(FI, Mid(FileName, Len(Direc) + 1, 5), 1, "", Access)
        ' 22 means file() rebuilt the key file. The "K" command is sent and the open is repeated
        ' so the new key file is opened normally.
        If Erro = 22 Then
            FileClose(FI)
            text = "K"
            Fabsp()
            file(FI, Mid(FileName, Len(Direc) + 1, 5), 1, "", Access)
        End If
        Return Erro
    End Function

    Public Sub MoveNext()
        If m_FilterOn Then
            ' At the end of the filtered list, NREG stays on the last record and only Erro is set
            ' to 15.
            If FilterCount < UBound(Nregs, 1) Then
                FilterCount = FilterCount + 1
                NREG = Nregs(FilterCount)
            Else
                Erro = 15
            End If
        Else
            ' A saved position is restored once, in place of advancing. Erro is not checked here,
            ' unlike in MoveFirst.
            If MustRestorePosition Then
                text = "A\" & SavePosition
                Fabsp()
                MustRestorePosition = False
            Else
                text = "N\" & FI
                Fabsp()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every index operation goes through the shared text field. fabs_emulate receives the command,
    ''' NREG and Erro, and callers read NREG and Erro after this returns.
    ''' </summary>
    Friend Sub Fabsp()
        fabs_emulate(text, NREG, Erro)
    End Sub

    ''' <summary>
    ''' Reads two digit characters as a number in base 10. A character below "0", such as a
    ''' space, counts as absent: "12" gives 12, " 7" gives 7, "5 " gives 5 and "  " gives 0.
    ''' </summary>
    Private Function CAS(ByRef B As String) As Integer
        Dim Tens As Integer = Asc(B) - 48
        Dim Units As Integer = Asc(Mid(B, 2)) - 48
        If Tens < 0 Then
            If Units > 0 Then
                Return Units
            Else
                Return 0
            End If
        Else
            If Units < 0 Then
                Return Tens
            Else
                Return Tens * 10 + Units
            End If
        End If
    End Function
#Region "Get del sistema"
    Private Function GetShort(ByRef NNreg As Integer, ByRef Field As Integer) As Short
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Positions are 1-based byte offsets: (record-1)*REGLEN + 1 + field offset. Example:
        ' record 3, REGLEN 18 and offset 8 give 45.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetShort, Pos)
        Exit Function
ErrorHandler:
        ' Resume re-runs the failing read. After 500 failures the error is raised as 50224.
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Private Function GetInteger(ByRef NNreg As Integer, ByRef Field As Integer) As Integer
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Same position rule and retry limit as GetShort.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetInteger, Pos)
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Private Function GetLong(ByRef NNreg As Integer, ByRef Field As Integer) As Integer
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Reads 4 bytes, since the result type is Integer. KField uses this for type 4.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetLong, Pos)
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Private Function GetDouble(ByRef NNreg As Integer, ByRef Field As Integer) As Double
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Same position rule and retry limit as GetShort, reading 8 bytes.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetDouble, Pos)
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Private Function GetField(ByRef NNreg As Integer, ByRef Field As Integer, Optional ByVal ToUCASE As Boolean = False) As String
        Dim Retries As Long
        Dim i As Integer
        Dim FieldList As String
        On Error GoTo ErrorHandler
        Dim Pos As Long = (NNreg - 1) * REGLEN + 1 + O(Field)
        ' Copying the blank template c(Field) sets the buffer length, and FileGet reads exactly
        ' that many characters.
        Dim Buffer As String = c(Field)
        ' A record number of 0 or less gives a position of 1 or less when the offset is 0, and
        ' Nothing is then returned without reading.
        If Not Pos > 0 Then
            Exit Function
        End If
        FileGet(FI, Buffer, Pos)
        If ToUCASE Then
            GetField = UCase(Buffer)
        Else
            GetField = Buffer
        End If
        Exit Function
ErrorHandler:
        ' An error before Pos is set, such as a bad field index, ends with Nothing and no retry.
        ' Otherwise it retries, but every 500th failure shows the edit buffer in a message box and
        ' returns without a value.
        If Pos > 0 Then
            Retries = Retries + 1
            If Retries Mod 500 = 0 Then
                For i = 1 To TP
                    FieldList = FieldList & M_Fields(i) & vbCrLf
                Next
                MsgBox(Err.Description & vbCrLf & "Problema GetField Insertando registro: " & vbCrLf & m_TableName & vbCrLf & m_TableDescripcion & vbCrLf & Comun & vbCrLf & FieldList, MsgBoxStyle.Exclamation)
            Else
                Resume
            End If
        End If
    End Function

    Private Function GetSingle(ByRef NNreg As Integer, ByRef Field As Integer) As Single
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Same position rule and retry limit as GetShort, reading 4 bytes.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetSingle, Pos)
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    Private Function GetDateTime(ByRef NNreg As Integer, ByRef Field As Integer) As Date
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        ' Same position rule and retry limit as GetShort.
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1 + O(Field)
        FileGet(FI, GetDateTime, Pos)
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function

    ''' <summary>
    ''' Reads the whole REGLEN-character record from the file number passed in, which hides the
    ''' class's FI. Record numbers below 1 give Nothing.
    ''' </summary>
    Private Function GetFullReg(ByRef FI As Integer, ByRef NNreg As Integer) As String
        Dim Retries As Integer
        On Error GoTo ErrorHandler
        If NNreg < 1 Then
            GetFullReg = Nothing
            Exit Function
        End If
        Dim Pos As Integer = (NNreg - 1) * REGLEN + 1
        Dim Buffer As String = Space(REGLEN)
        FileGet(FI, Buffer, Pos)
        GetFullReg = Buffer
        Exit Function
ErrorHandler:
        Retries = Retries + 1
        If Retries > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Function
#End Region
#Region "anula o borra"
    Public Sub KillDB(ByRef Confirm As Boolean)
        ' Without Confirm nothing happens. Otherwise both handles are closed and "K" is sent
        ' before the files are deleted, and the .NSw file is deleted only if Dir finds it.
        If Confirm Then
            FileClose(FI)
            FileClose(FiMem)
            text = "K"
            Fabsp()
            Kill(Direc & File_Name & Comun & ".NSd")
            Kill(Direc & File_Name & Comun & ".NSc")
            If Len(Dir(Direc & File_Name & Comun & ".NSw", FileAttribute.Normal)) > 0 Then Kill(Direc & File_Name & Comun & ".NSw")
        End If
    End Sub

    ''' <summary>
    ''' Record numbers of 0 or less are ignored. The record stays locked from the index delete until
    ''' the overwrite is done, and is unlocked before raising 50220.
    ''' </summary>
    Private Sub DEL(ByVal DNreg As Integer)
        If DNreg > 0 Then
            Dim Pos As Integer
            Dim Blank As String
            Lockfield(DNreg, 0, 0)
            text = "D\" & DNreg & "\Y\" & Str(FI) & GetJustKeys(DNreg)
            Fabsp()
            If Erro <> 0 Then unLockfield(DNreg, 0, 0) : Err.Raise(50220, , "Error indexados anulando registro: " & m_TableName)
            ' The slot is kept but filled with NUL characters and tagged "ANULADO". Later records
            ' keep their positions, because position is computed from the record number.
            Blank = New String(Chr(0), REGLEN)
            Mid(Blank, 1, 7) = "ANULADO"
            Pos = (DNreg - 1) * REGLEN + 1
            FilePut(FI, Blank, Pos)
            unLockfield(DNreg, 0, 0)
        End If
    End Sub
#End Region
#End Region
#End Region
End Class

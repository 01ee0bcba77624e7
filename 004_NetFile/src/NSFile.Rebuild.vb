' Rebuilds a table's fixed-length data file and then its key file. Rebuild reads the data file in
' blocks of whole records and drops any record marked "ANULADO" or failing a date or character
' check. It packs the kept records into a temporary "ZZ" file, renames that over the original, and
' collects one sort key per record. The sorted keys are fed one at a time to AddUp, which fills
' index pages level by level, and AddLast then writes the pages still in memory; GetDatos supplies
' the keys for every index after the first. Comun, FI and the page arrays are shared state, so
' GetNodeLevels and the ReDim of KeysPerLevel, PagePos, FirstKey and LastKey must run before AddUp
' for each index.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility

Imports System.Environment

Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Security.Cryptography

Imports System.Math


Partial Public Class NSFile

    ''' <summary>
    ''' Returns Erro as the calls below leave it. Raises 50230 when no table is open, and passes on
    ''' the lock error when the data file cannot be locked.
    ''' </summary>
    Public Function Rebuild() As Integer
        Dim ReplaceComun As Boolean = False
        Dim ComunAnt As String = ""
        Dim TotReg As Integer = 0
        Dim MaxBloque As Integer = 0
        Dim BloqueArea As Integer = 0
        Dim PosRegArea As Integer = 0
        Dim PosReg As Integer = 0
        Dim PosPut As Integer = 0
        Dim Cont As Integer = 0
        Dim ContReg As Integer = 0
        Dim RegArea As Integer = 0
        Dim RegAreaRest As Integer = 0
        Dim nRegistro As Long = 0
        Dim i As Integer = 0
        Dim Bee As Integer = 0
        Dim j As Integer = 0
        Dim DevCar As Integer = 0
        Dim lNum As Integer = 0
        Dim Valido As Boolean = False
        Dim PosCla As Double = 0
        Dim Intento As Integer = 0
        Dim NumReg As Integer = 0

        Dim BloqueArea2 As String = ""
        Dim BloqueSalida As String = ""

        Dim CLAVES() As String = Nothing

        Dim PosMemo As Integer = 0
        Dim Existentes As Integer = 0

        Dim Bloque As String = ""
        Dim MemoFile As Integer = 0
        Dim KeysLen() As Integer
        ' NumCla starts at ClNum and is lowered only when an index has a total key length of 0.
        Dim NumCla As Integer = ClNum

        Dim NomArch As String
        Dim TRest As Integer
        Dim Mascara As String

        ' A name that is empty or starts with Chr(0) counts as no open table.
        If File_Name = "" OrElse Asc(File_Name) = 0 Then

            Err.Raise(50230, , "Base de datos no abierto")
            Exit Function
        End If

        text = "K"
        Call Fabsp()
        ''''''''''''''''''''RUTINA DE RECONSTRUCCIÓN DEL ARCHIVO DE DATOS Y LAS CLAVES
        If Len(Dir(Direc & File_Name & Comun & ".nsd", FileAttribute.Normal)) Then
            If UCase(File_Name) = "INMO2" Then
                ReplaceComun = True
            End If
            ' A zero-length data file is deleted together with its key file instead of being
            ' rebuilt. Resume Next keeps a missing key file from stopping the function.
            If FileLen(Direc & File_Name & Comun & ".nsd") = 0 Then
                FileClose()
                Kill(Direc & File_Name & Comun & ".nsd")
                On Error Resume Next
                If Len(Dir(Direc & File_Name & Comun & ".nsc", FileAttribute.Normal)) Then
                    Kill(Direc & File_Name & Comun & ".nsc")
                End If
            Else

                file(FI, File_Name, 0, "", OpenAccess.Default)
                On Error Resume Next
                ' The whole file is locked, so any error here is taken to mean another user holds
                ' it.
                Lock(FI)
                If Err.Number Then
                    ' Resume Next would skip the Raise too, so it is turned off, which clears Err.
                    Dim LockErr As Integer = Err.Number
                    On Error GoTo 0
                    Err.Raise(LockErr, , "No se puede Rebuild si el archivo está en uso por otro usuario")
                    Exit Function
                End If
                On Error GoTo erro_creando
                ComunAnt = Comun
                ' The later rename of File_Name & "ZZ.NSd" and the restore from ComunAnt both
                ' depend on Comun being "ZZ" while the copy is made.
                Comun = "ZZ"

                ' A leftover temporary file is deleted first so that the copy starts empty.
                If Len(Dir(Direc & File_Name & "ZZ.NSd", FileAttribute.Normal)) > 0 Then
                    Kill(Direc & File_Name & "ZZ.NSd")
                End If
                file(NumReg, File_Name, 0, "", OpenAccess.Default)

                ' Types 8 and 20 accept only digits and spaces in field 1. Every other type
                ' accepts printable ASCII (32 to 126). Type 5 is checked as a date before either
                ' rule applies.
                Select Case D(1)
                    Case 8, 20
                        ReplaceComun = False
                    Case Else
                        ReplaceComun = True
                End Select

                ' Mascara is as many zeros as TotReg has digits. For example, 1234 records give
                ' "0000", so record 7 is written as "0007".
                TotReg = CInt(LOF(FI)) \ REGLEN
                TRest = GetDigitos(TotReg)
                Mascara = Left("0000000000", TRest)
                '''''''''''''''''''''''''''''''''''''
                ' lee todo el archivo
                ' copia los datos activos al archivo temporal
                ' copia las claves activas
                ' reconstruye el Archivo
                '''''''''''''''''''''''''''''''''''''
                MaxBloque = (63000 \ REGLEN) * REGLEN

                BloqueArea = LOF(FI)

                Seek(FI, 1)
                Seek(NumReg, 1)
                PosRegArea = 0

                ' Slots 0 to TotReg are enough for every record, but only kept records fill a
                ' slot.
                ReDim CLAVES(TotReg)
                Cont = 0

                ' Full blocks are read while more than MaxBloque bytes remain. The last block
                ' shrinks to the remainder, and the loop ends when none is left. Trailing bytes
                ' shorter than a record are read but never used.
                While True
                    If BloqueArea - PosRegArea > MaxBloque Then
                    Else

                        If (BloqueArea - PosRegArea) = 0 Then
                            Exit While
                        Else
                            MaxBloque = BloqueArea - PosRegArea
                        End If

                    End If

                    BloqueArea2 = Space(MaxBloque)

                    ' The buffer's length sets how many bytes FileGet reads, starting at 1-based
                    ' byte PosRegArea + 1.
                    FileGet(FI, BloqueArea2, PosRegArea + 1, False)

                    PosRegArea = PosRegArea + MaxBloque

                    ContReg = MaxBloque \ REGLEN
                    RegArea = ContReg * REGLEN
                    BloqueSalida = Space(RegArea)

                    RegAreaRest = 0

                    For i = 0 To ContReg - 1
                        PosReg = i * REGLEN + 1
                        ' A record whose text at PosReg + O(1) begins with "ANULADO" is skipped
                        ' and gets no key.
                        If Mid(BloqueArea2, PosReg + O(1), 7) <> "ANULADO" Then
                            c(1) = Mid(BloqueArea2, PosReg + O(1), CC(1))
                            Valido = True

                            If D(1) = 5 Then
                                If Not IsDate(CFECHA(c(1))) Then Valido = False
                            Else

                                If ReplaceComun Then
                                    ' Any one character out of range rejects the record. The loop
                                    ' still runs to the end of the field.
                                    For j = 1 To Len(c(1))
                                        DevCar = Asc(Mid(c(1), j, 1))
                                        Select Case DevCar
                                            Case 32 To 126
                                            Case Else
                                                Valido = False
                                        End Select
                                    Next
                                Else
                                    For j = 1 To Len(c(1))
                                        DevCar = Asc(Mid(c(1), j, 1))
                                        Select Case DevCar
                                            Case 32, 48 To 57
                                            Case Else
                                                Valido = False
                                        End Select
                                    Next
                                End If
                            End If
                            If Valido Then
                                ' Kept records are packed, so gaps left by dropped ones close up.
                                ' With REGLEN 100, the third kept record (nRegistro 2) goes to
                                ' byte 201.
                                PosPut = nRegistro * REGLEN + 1
                                FilePut(NumReg, Mid(BloqueArea2, PosReg, REGLEN), PosPut, False)

                                For lNum = 1 To CMCLAVEN(1)
                                    ' The key is the index-1 parts joined in order, then the
                                    ' 1-based record number in the new file. For example, parts
                                    ' "ABC" and "12" of record 7 with Mascara "0000" give
                                    ' "ABC120007".
                                    CLAVES(nRegistro) = CLAVES(nRegistro) & Mid$(BloqueArea2, PosReg + O(C1(1, lNum)) + C2(1, lNum) - 1, C3(1, lNum))
                                Next
                                CLAVES(nRegistro) = CLAVES(nRegistro) & Format(nRegistro + 1, Mascara)
                                nRegistro = nRegistro + 1

                            End If

                        End If

                    Next
                    Cont = Cont + ContReg

                    BloqueArea2 = ""

                End While
                ' Every file is closed before the original data file is deleted and the temporary
                ' one renamed into its place, because open files cannot be removed.
                Unlock(FI)
                text = "K"
                Call Fabsp()

                FileClose()

                Kill(Direc & File_Name & ComunAnt & ".NSd")
                Rename(Direc & File_Name & "ZZ.NSd", Direc & File_Name & ComunAnt & ".NSd")
                Comun = ComunAnt
                ''''''''''''''''''''''''''''''''''''''''''''''
                ' devuelve los datos El archivo creado a su lugar
                ' define todos los indices
                ' y cierra los archivos
                '''''''''''''''''''''''''''''''''''''''''''''''
            End If
        End If

        ' TotReg becomes the count of kept records. CLAVES is trimmed to its last filled slot,
        ' which leaves an empty array when nothing was kept.
        TotReg = nRegistro
        nRegistro = nRegistro - 1
        ReDim Preserve CLAVES(nRegistro)
        ' Because the zero-padded record number follows the key, equal keys sort in record order.
        Array.Sort(CLAVES)
        ' For indexes after the first, GetDatos reads the reopened, rebuilt file through FI.
        file(FI, File_Name, 0, "", OpenAccess.Default)

        'Recreando el archivo de claves
        ReDim KeysLen(ClNum)
        ' KeysLen(i) is the sum of the part lengths, for example parts of 6 and 4 give 10. The
        ' first index whose total is 0 ends the list, and NumCla counts the indexes before it
        ' (all ClNum when none is 0).
        For i = 1 To ClNum
            KeysLen(i) = 0
            For j = 1 To CMCLAVEN(i)
                KeysLen(i) = KeysLen(i) + C3(i, j)
            Next
            If KeysLen(i) = 0 Then
                NumCla = i - 1
                Exit For
            End If
        Next

        NomArch = Direc & File_Name & Comun & ".NSC"
        If Len(Dir(NomArch, FileAttribute.Normal)) Then Kill(NomArch)
        ' The old key file is removed before create_index2 is given the index count, key lengths
        ' and record count.
        Call create_index2(NomArch, NumCla, KeysLen, TotReg)

        For Bee = 1 To NumCla

            ' Index 1 reuses the keys gathered during the copy. Each later index reads them again
            ' from the data file.
            If Bee > 1 Then CLAVES = GetDatos(Bee)

            ' NL is the deepest level. A page holds MAX_IDXS_PER_PAGE - 1 entries, which is the
            ' same limit AddUp uses.
            NL = GetNodeLevels(TotReg, MAX_IDXS_PER_PAGE(Bee) - 1)
            ' The ReDim resets the counters and first and last keys, so no page state carries over
            ' from the previous index.
            ReDim KeysPerLevel(NL), PagePos(NL), FirstKey(NL), LastKey(NL)

            For i = 0 To UBound(CLAVES)
                ' The key part is upper-cased, and the rest is read back as the record number.
                ' With KeysLen 5, "ABC120007" becomes key "ABC12" at position 7.
                AddUp(Bee, UCase(Left(CLAVES(i), KeysLen(Bee))), NL, CInt(Mid(CLAVES(i), KeysLen(Bee) + 1)), KeysLen(Bee))
            Next
            AddLast(NL)
        Next

        file(FI, File_Name, 1, "", OpenAccess.Default)
        If FiMem > 0 Then
            'RECREAR EL ARCHIVO ZZZ
            MemoFile = FreeFile()
            FileOpen(MemoFile, Direc & File_Name & Comun & ".zzz", OpenMode.Binary)
            'COPIANDO DESDE EL VIEJO PARA EL NUEVO
            'Buscando posicion de iMemo en el archivo
            For i = 1 To TP
                ' PosMemo stays 0 when no field has type iMemo.
                If D(i) = vDescription.iMemo Then
                    PosMemo = i
                    Exit For
                End If
            Next
            ' The count comes from the rebuilt file. Each non-empty memo is written through
            ' PutMemo between two Swap calls on MemoFile and FiMem. A record with no memo gets 0
            ' from PutInteger instead.
            For i = 1 To CInt(LOF(FI)) \ REGLEN
                Bloque = GetMemo(i, PosMemo)
                If Len(Bloque) > 0 Then
                    VariosIdx.Swap(MemoFile, FiMem)
                    PutMemo(i, PosMemo, Bloque)
                    VariosIdx.Swap(MemoFile, FiMem)
                Else
                    PutInteger(i, PosMemo, 0)
                End If
            Next

            ' Both memo files are closed before the old .NSw is deleted and the .zzz copy renamed
            ' to take its place.
            FileClose(FiMem)
            FileClose(MemoFile)
            Kill(Direc & File_Name & Comun & ".NSw")
            Rename(Direc & File_Name & Comun & ".zzz", Direc & File_Name & Comun & ".NSW")
        End If
        Rebuild = Erro
        FileClose()
        text = "K"
        Call Fabsp()

        Exit Function
erro_creando:
        ' Error 70 (permission denied) re-runs the failing statement. After 500 retries, counted
        ' over the whole call, the error is raised.
        If Err.Number = 70 Then

            Intento = Intento + 1

            If Intento > 500 Then
                Err.Raise(Err.Number, , Err.Description)
            End If

            Resume
        End If

        ' Any other error is passed over with Resume Next. Inside the record checks, this leaves
        ' Valido True unless a later check clears it.
        Valido = True
        Resume Next

    End Function

    ''' <summary>
    ''' Builds the sorted key list for index idx from the data file open on FI, in the same
    ''' key-then-record-number format Rebuild uses. It drops only "ANULADO" records and applies no
    ''' character or date check.
    ''' </summary>
    Private Function GetDatos(ByVal idx As Integer) As String()

        Dim CLAVES() As String
        Dim nRegistro As Integer = CInt(LOF(FI)) \ REGLEN
        Dim MaxBloque As Integer
        Dim BloqueArea As Integer
        Dim PosRegArea As Integer
        Dim Cont As Integer
        Dim BloqueArea2 As String
        Dim ContReg As Integer
        Dim PosReg As Integer
        Dim nClave As Long
        Dim I2 As Integer
        Dim lNum As Integer
        ' The width comes from the record count of the file being read. AddUp reads the number
        ' back with Mid after KeysLen, so the width may differ from Rebuild's Mascara.
        Dim TRest As Integer = GetDigitos(nRegistro)
        Dim Bloque As String = Left("0000000000", TRest)

        MaxBloque = (63000 \ REGLEN) * REGLEN

        BloqueArea = LOF(FI)
        Seek(FI, 1)
        PosRegArea = 0

        ReDim CLAVES(nRegistro)
        Cont = 0

        While True
            If BloqueArea - PosRegArea > MaxBloque Then
            Else

                If (BloqueArea - PosRegArea) = 0 Then
                    Exit While
                Else
                    MaxBloque = BloqueArea - PosRegArea
                End If

            End If

            BloqueArea2 = Space(MaxBloque)

            FileGet(FI, BloqueArea2, PosRegArea + 1, False)

            PosRegArea = PosRegArea + MaxBloque

            ContReg = MaxBloque \ REGLEN

            For I2 = 0 To ContReg - 1
                PosReg = I2 * REGLEN + 1
                If Mid(BloqueArea2, PosReg + O(1), 7) <> "ANULADO" Then
                    For lNum = 1 To CMCLAVEN(idx)
                        CLAVES(nClave) = CLAVES(nClave) & Mid$(BloqueArea2, PosReg + O(C1(idx, lNum)) + C2(idx, lNum) - 1, C3(idx, lNum))
                    Next
                    CLAVES(nClave) = CLAVES(nClave) & Format(nClave + 1, Bloque)
                    nClave = nClave + 1

                End If

            Next

        End While

        ' With no record kept, nClave - 1 is -1 and the result is an empty array.
        ReDim Preserve CLAVES(nClave - 1)
        Array.Sort(CLAVES)

        GetDatos = CLAVES

    End Function

    ''' <summary>
    ''' Adds one key and position to the page being filled at Level. A page has a flag at byte 1 and
    ''' a count at bytes 2 and 3, and entry n starts at byte n * (LenCla + 4) + 4 as key bytes plus
    ''' a 4-byte position. With LenCla 5, entry 2 starts at byte 22.
    ''' </summary>
    Private Function AddUp(ByVal Idx As Integer, _
        ByVal KeytoAdd As String, ByVal Level As Integer, _
        ByVal Position As Integer, ByVal LenCla As Integer) _
        As String

        Dim i As Integer
        Dim Carry As String = ""
        Dim Desplazar As Integer = 0

        ' A count of 0 means the page is full, or no page has been started yet. The first page of
        ' a level has an empty LastKey and is not written here.
        If KeysPerLevel(Level) = 0 Then
            If Len(LastKey(Level)) > 0 Then
                ' When the incoming key equals the last key of a full page, the run of equal keys
                ' at the end moves to the new page. For example, with MAX 5 and page A,B,C,C,
                ' another C cuts the old page to A,B (count 2, Desplazar 2), and the new page
                ' starts C,C,C. A page whose first key equals its last key is left whole.
                If (LastKey(Level) = KeytoAdd) Then
                    If (FirstKey(Level) <> LastKey(Level)) Then
                        For i = MAX_IDXS_PER_PAGE(Idx) - 2 To 0 Step -1
                            If (Mid(page_data(Level), i * (LenCla + 4) + 4, LenCla) <> LastKey(Level)) Then
                                Carry = Mid(page_data(Level), (i + 1) * (LenCla + 4) + 4) : Mid(page_data(Level), 2, 2) = CVDMKD.MKI(CShort(i + 1)) : Desplazar = MAX_IDXS_PER_PAGE(Idx) - (i + 2) : Exit For
                            End If
                        Next
                    End If
                End If
                ' The finished page is written to its own position before its buffer is reused.
                FilePut(Key_File, page_data(Level), PagePos(Level))
            End If

            page_data(Level) = New String(Chr(0), PageSize)
            If Desplazar Then Mid(page_data(Level), 4, Len(Carry)) = Carry : KeysPerLevel(Level) = Desplazar

            ' A new page below the root gets the next free page position. Its first key and that
            ' position are then added to the level above, so each parent entry points at the child
            ' page starting with that key. PagePos must be set before the recursive call, because
            ' that call stores it.
            If Level > 0 Then
                NextPagePos = NextPagePos + PageSize
                PagePos(Level) = NextPagePos
                AddUp(Idx, KeytoAdd, Level - 1, PagePos(Level), LenCla)
                ' Byte 1 is set to Chr(1) on every page except those at level NL, the level that
                ' holds record positions.
                If Not (Level = NL) Then Mid(page_data(Level), 1, 1) = Chr(1)
            Else
                ' Level 0 is a single root page at the index's offset.
                PagePos(Level) = index_offset(Idx)
                If Not (Level = NL) Then Mid(page_data(Level), 1, 1) = Chr(1)
            End If

            FirstKey(Level) = KeytoAdd
        End If

        Mid(page_data(Level), KeysPerLevel(Level) * (LenCla + 4) + 4, LenCla + 4) = _
            KeytoAdd + CVDMKD.MKL(Position)

        KeysPerLevel(Level) += 1

        Mid(page_data(Level), 2, 2) = CVDMKD.MKI(CShort(KeysPerLevel(Level)))

        ' A page holds MAX_IDXS_PER_PAGE - 1 entries. When it is full, its last key is kept for
        ' the duplicate check and the count is reset, so the next key starts a new page.
        If KeysPerLevel(Level) = MAX_IDXS_PER_PAGE(Idx) - 1 Then
            LastKey(Level) = KeytoAdd
            KeysPerLevel(Level) = 0
        End If

    End Function

    ''' <summary>
    ''' Writes the pages still in memory at levels 0 through level, root first. Rebuild calls it
    ''' with NL after the last key of an index.
    ''' </summary>
    Private Sub AddLast(ByVal level As Integer)

        If level < 0 Then Exit Sub
        AddLast(level - 1)
        FilePut(Key_File, page_data(level), PagePos(level))

    End Sub
    ''' <summary>
    ''' Counts how many times the count must be divided by KeysPerPage (plus 1) to reach 1, then
    ''' subtracts 1. For example, 1000 keys at 99 per page go 1000 to 11 to 1, giving 1, so the
    ''' levels are a root and leaves. 50 keys give 0, a single root page. Because of the + 1, the
    ''' count never falls below 1, so 0 records also give 0.
    ''' </summary>
    Public Function GetNodeLevels(ByVal Tregs As Integer, ByVal KeysPerPage As Integer) As Integer
        Dim CurLevel As Integer, CurNumber As Integer

        CurNumber = Tregs
        Do
            CurLevel += 1
            CurNumber = CurNumber \ KeysPerPage + 1
        Loop Until CurNumber = 1
        GetNodeLevels = CurLevel - 1

    End Function

    ''' <summary>
    ''' Returns the smallest Ig for which Num &lt; 10 ^ Ig, so 999 gives 3, 1000 gives 4, and 0
    ''' gives 1. Only Ig up to ClNum is tried, and 0 is returned when Num needs more digits than
    ''' that.
    ''' </summary>
    Function GetDigitos(ByVal Num As Integer) As Integer
        Dim Ig As Integer
        For Ig = 1 To ClNum
            If (Num / (10 ^ Ig)) < 1 Then
                GetDigitos = Ig
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Uses the same lock, copy and rename steps as Rebuild, but splits each kept record into
    ''' c(1..TP) and appends it block by block. It then deletes the key file and leaves its
    ''' rebuilding to the reopen instead of building pages itself. The memo copy matches Rebuild's.
    ''' </summary>
    Public Function RebuildOld() As Integer

        Dim Especial As Boolean = False
        Dim ComunAnt As String = ""
        Dim TotReg As Integer = 0
        Dim MaxBloque As Integer = 0
        Dim BloqueArea As Integer = 0
        Dim PosRegArea As Integer = 0
        Dim PosReg As Integer = 0
        Dim PosPut As Integer = 0
        Dim Cont As Integer = 0
        Dim ContReg As Integer = 0
        Dim RegArea As Integer = 0
        Dim RegAreaRest As Integer = 0
        Dim I2 As Integer = 0
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim DevCar As Integer = 0
        Dim Valido As Boolean = False
        Dim PosCla As Double = 0
        Dim Intento As Integer = 0
        Dim NumReg As Integer = 0

        Dim BloqueArea2 As String = ""
        Dim BloqueSalida As String = ""

        Dim CLAVES() As String

        Dim PosMemo As Integer = 0
        Dim Existentes As Integer = 0

        Dim Bloque As String = ""
        Dim MemoFile As Integer = 0

        If File_Name = "" OrElse Asc(File_Name) = 0 Then
            Err.Raise(50230, , "Base de datos no abierto")
            Exit Function
        End If

        text = "K"
        Call Fabsp()
        ''''''''''''''''''''RUTINA DE RECONSTRUCCIÓN DEL ARCHIVO DE DATOS Y LAS CLAVES
        If Len(Dir(Direc & File_Name & Comun & ".nsd", FileAttribute.Normal)) Then
            If UCase(File_Name) = "INMO2" Then
                Especial = True
            End If
            If FileLen(Direc & File_Name & Comun & ".nsd") = 0 Then
                FileClose()
                Kill(Direc & File_Name & Comun & ".nsd")
                On Error Resume Next
                If Len(Dir(Direc & File_Name & Comun & ".nsc", FileAttribute.Normal)) Then
                    Kill(Direc & File_Name & Comun & ".nsc")
                End If
            Else

                file(FI, File_Name, 0, "", OpenAccess.Default)
                On Error Resume Next
                Lock(FI)

                If Err.Number Then
                    Dim LockErr As Integer = Err.Number
                    On Error GoTo 0
                    Err.Raise(LockErr, , "No se puede Rebuild si el archivo está en uso por otro usuario")
                    Exit Function
                End If
                On Error GoTo ErrorDeRebuild

                ComunAnt = Comun
                Comun = "ZZ"

                If Len(Dir(Direc & File_Name & "ZZ.NSd", FileAttribute.Normal)) > 0 Then
                    Kill(Direc & File_Name & "ZZ.NSd")
                End If

                file(NumReg, File_Name, 0, "", OpenAccess.Default)

                Select Case D(1)
                    Case 8, 20
                        Especial = False
                    Case Else
                        Especial = True
                End Select

                TotReg = CInt(LOF(FI)) \ REGLEN
                MaxBloque = (63000 \ REGLEN) * REGLEN

                BloqueArea = LOF(FI)

                Seek(FI, 1)
                Seek(NumReg, 1)
                PosRegArea = 0

                ReDim CLAVES(TP)
                Cont = 0

                While True
                    If BloqueArea - PosRegArea > MaxBloque Then
                    Else

                        If (BloqueArea - PosRegArea) = 0 Then
                            Exit While
                        Else
                            MaxBloque = BloqueArea - PosRegArea
                        End If

                    End If

                    BloqueArea2 = Space(MaxBloque)

                    FileGet(FI, BloqueArea2, PosRegArea + 1, False)

                    PosRegArea = PosRegArea + MaxBloque

                    ContReg = MaxBloque \ REGLEN
                    RegArea = ContReg * REGLEN
                    BloqueSalida = Space(RegArea)

                    RegAreaRest = 0

                    For I2 = 0 To ContReg - 1
                        PosReg = I2 * REGLEN + 1
                        If Mid(BloqueArea2, PosReg + O(1), 7) <> "ANULADO" Then
                            Valido = True

                            If D(1) = 5 Then
                                ' For type 5, only field 1 is read first, and the remaining fields
                                ' are split only after the date is valid.
                                c(1) = Mid(BloqueArea2, PosReg + O(1), CC(1))
                                If Not IsDate(CFECHA(c(1))) Then
                                    Valido = False
                                Else
                                    For i = 1 To TP
                                        c(i) = Mid(BloqueArea2, PosReg + O(i), CC(i))
                                    Next
                                End If
                            Else
                                If Especial Then
                                    For i = 1 To TP
                                        c(i) = Mid(BloqueArea2, PosReg + O(i), CC(i))
                                    Next
                                    For j = 1 To Len(c(1))
                                        DevCar = Asc(Mid(c(1), j, 1))
                                        Select Case DevCar
                                            Case 32 To 126
                                            Case Else
                                                Valido = False
                                        End Select
                                    Next
                                Else
                                    For i = 1 To TP
                                        c(i) = Mid(BloqueArea2, PosReg + O(i), CC(i))
                                    Next
                                    For j = 1 To Len(c(1))
                                        DevCar = Asc(Mid(c(1), j, 1))
                                        Select Case DevCar
                                            Case 32, 48 To 57
                                            Case Else
                                                Valido = False
                                        End Select
                                    Next
                                End If
                            End If
                            If Valido Then
                                ' RegAreaRest counts the records kept in this block, so each one
                                ' lands right after the previous one in BloqueSalida.
                                PosPut = RegAreaRest * REGLEN + 1
                                RegAreaRest = RegAreaRest + 1
                                For i = 1 To TP
                                    ' Only field bytes are written, so any record bytes that no
                                    ' field covers stay as spaces from Space(RegArea).
                                    Mid(BloqueSalida, PosPut + O(i), CC(i)) = c(i)
                                Next

                            End If

                        End If

                    Next 'Next sobre los Register del BloqueArea
                    Cont = Cont + ContReg
                    ' The percentage is the number of records read so far. For example, 630 of
                    ' 2000 records gives 31.
                    RaiseEvent Progress(Cont * 100 \ TotReg)
                    BloqueArea2 = ""
                    ' The output is cut to the kept records, and record number -1 makes FilePut
                    ' write at the current position, so blocks are appended in the order they are
                    ' read.
                    BloqueSalida = Left(BloqueSalida, RegAreaRest * REGLEN)
                    FilePut(NumReg, BloqueSalida, -1, False)
                End While

                Unlock(FI)

                text = "K"
                Call Fabsp()

                FileClose()

                Kill(Direc & File_Name & ComunAnt & ".NSd")

                Rename(Direc & File_Name & "ZZ.NSd", Direc & File_Name & ComunAnt & ".NSd")
                Comun = ComunAnt
                ''''''''''''''''''''''''''''''''''''''''''''''
                ' devuelve los datos El archivo creado a su lugar
                ' define todos los indices
                ' y cierra los archivos
                '''''''''''''''''''''''''''''''''''''''''''''''

            End If

        End If

        'Recreando el archivo de claves
        If Len(Dir(Direc & File_Name & Comun & ".nsc", FileAttribute.Normal)) Then
            ' The key file is removed so that the reopen below has to rebuild it.
            Kill(Direc & File_Name & Comun & ".nsc")
        End If

        file(FI, File_Name, 1, "", OpenAccess.Default)
        ' The key file was rebuilt (Erro 22), so the table is opened a second time, as OpenFile does.
        If Erro = 22 Then FileClose(FI) : text = "K" : Fabsp() : file(FI, File_Name, 1, "", OpenAccess.Default)

        If FiMem > 0 Then
            'RECREAR EL ARCHIVO ZZZ
            MemoFile = FreeFile()
            FileOpen(MemoFile, Direc & File_Name & Comun & ".zzz", OpenMode.Binary)
            'COPIANDO DESDE EL VIEJO PARA EL NUEVO
            'Buscando posicion de iMemo en el archivo
            For I2 = 1 To TP
                If D(I2) = vDescription.iMemo Then
                    PosMemo = I2
                    Exit For
                End If
            Next
            For I2 = 1 To CInt(LOF(FI)) \ REGLEN
                Bloque = GetMemo(I2, PosMemo)
                If Len(Bloque) > 0 Then
                    VariosIdx.Swap(MemoFile, FiMem)
                    PutMemo(I2, PosMemo, Bloque)
                    VariosIdx.Swap(MemoFile, FiMem)
                Else
                    PutInteger(I2, PosMemo, 0)
                End If
            Next

            FileClose(FiMem)
            FileClose(MemoFile)
            Kill(Direc & File_Name & Comun & ".NSw")
            Rename(Direc & File_Name & Comun & ".zzz", Direc & File_Name & Comun & ".NSW")
        End If

        RebuildOld = Erro

        Exit Function

ErrorDeRebuild:

        ' Error 70 re-runs the failing statement up to 500 times in total. Any other error leaves
        ' Valido True and moves on to the next statement.
        If Err.Number = 70 Then
            Intento = Intento + 1
            If Intento > 500 Then
                Err.Raise(Err.Number, , Err.Description)
            End If

            Resume
        End If

        Valido = True
        Resume Next

    End Function

    ''' <summary>
    ''' Unlike Rebuild, this checks, packs and drops no record and copies no memo file.
    ''' </summary>
    Public Function ReIndex() As Boolean
        text = "K"
        Call Fabsp()
        ' Only the key file is removed before reopening. The rebuilt key file (Erro 22) needs the
        ' table opened a second time, as OpenFile does; failures raise, so reaching the end is True.
        If Len(Dir(Direc & File_Name & Comun & ".nsc", FileAttribute.Normal)) Then Kill(Direc & File_Name & Comun & ".nsc")
        file(FI, File_Name, 1, "", OpenAccess.Default)
        If Erro = 22 Then FileClose(FI) : text = "K" : Fabsp() : file(FI, File_Name, 1, "", OpenAccess.Default)
        Return True
    End Function

End Class

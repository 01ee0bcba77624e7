Partial Public Class NSFile


    'FFFFFFFFFFFFFFFF---Declares de la clase FFFFFFFFFFFFFFFFFFFF
    '---Tamaño de pagina---

#Region " Eventos "

#End Region


#Region "FUNCIONES PUBLICAS--------------------------"


#Region " Public Properties "


#End Region


#Region " Internal "

    ''' <param name="finum">Text file number open for read.
    ''' Is suppossed file pointer set at top of file. (FilePointer = 1)</param>

    Private Sub cladepur2(ByRef finum As Integer, ByVal FileName As String)

        On Error GoTo L4

        Dim primary_key(99) As Integer 'campo de cada llave primaria
        Dim num_regs As Integer
        Dim i As Integer
        Dim FldType As Integer 'tipo del campo
        Dim tb_1 As Integer
        Dim tb_2 As Integer
        Dim NUMTABL As Integer 'numero de tablas
        Dim Keys() As String
        Dim cont As Integer
        Dim FNSA As Integer
        Dim tb_full As String
        Dim tb_header As String
        Dim Field1, Field2, Field3, Field4, Field6 As String
        Dim NumIndex As Integer
        Dim NumRecs As Integer
        Dim filepath As String
        Dim lenNSD As Integer
        Dim ProgRecSize As Integer
        Dim FiLen As Integer
        Dim nrecs As Integer
        Dim FileKey As String
        Dim num_klcs As Integer ' numero de llaves compuestas
        Dim Ncrs2 As Integer
        Dim FldTotalLen As Integer 'longitud total
        Dim mframe() As String
        '------------------
        InMemory = False
        '-------------------
        Dim ErrCharge As Integer
        Dim tbStr2 As Integer
        Dim klc_1, klcfld_1, klc_2, klcfld_2 As Integer
        Dim nrfld, nrfldrc As Integer

        'Inicio en 100 para liberar
        If finum = 0 Then finum = 1
        cont = 100 + finum

        Dim tblfld(99) As Integer 'longitud de cada campo
        Dim NumField(10, 5) As Integer
        Dim OfeField(10, 5) As Integer
        Dim LenField(10, 5) As Integer
        Dim NumKlcFld(10) As Integer
        Dim tbStr1(10) As String
        Dim MaxFdRc(10) As Integer

        '-------------
        FNSA = FreeFile()
        '--------------
        If IdxTableDir = "" Then IdxTableDir = VariosIdx.TableDir()
        If Right(IdxTableDir, 1) <> "\" Then IdxTableDir = IdxTableDir & "\"

        If Len(FileName) = 5 Then

            tb_full = IdxTableDir & FileName & ".NSA"
        Else
            ' Otherwise the table name is the five characters ending two before the end. Example:
            ' a name ending "ABCDE01" uses ABCDE.
            tb_full = IdxTableDir & Mid(FileName, Len(FileName) - 6, 5) & ".NSA"
        End If

        FileOpen(FNSA, tb_full, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        ' A file under 100 bytes counts as missing.
        If LOF(FNSA) < 100 Then
            FileClose(FNSA)
            Err.Raise(50225, Description:="Table not found: " & tb_full)
            Exit Sub
        End If


        'leer el header del archivo .NSA
        tb_header = Space(4000)

        ' tblfld and primary_key take indices up to 99, which bounds NUMTABL and the key order.
        FileGet(FNSA, tb_header)

        NUMTABL = CInt(Mid(tb_header, 1, 2))
        If NUMTABL < 1 Then
            FileClose(FNSA)
            ' The .NSA file is deleted before the error is raised.
            Kill(tb_full)

            Err.Raise(50226, Description:="Invalid table: " & tb_full)
            Exit Sub
        End If

        For tb_2 = 1 To NUMTABL

            ' Field n's 33-byte descriptor starts at n*33+1, after a 33-byte header slot whose
            ' first two characters hold the field count. Type is at +6, declared length at +4,
            ' primary-key order at +31.
            tb_1 = tb_2 * 33 + 1
            FldType = CInt(Mid(tb_header, tb_1 + 6, 2))

            ' Known types have fixed sizes; any other type uses the declared length. The sum is
            ' the record length.
            Select Case FldType

                Case 1
                    tblfld(tb_2) = 2
                Case 2, 4, 6
                    tblfld(tb_2) = 4
                Case 3, 7, 80 To 85
                    tblfld(tb_2) = 8
                Case 5
                    tblfld(tb_2) = 6
                Case Else
                    tblfld(tb_2) = CInt(Mid(tb_header, tb_1 + 4, 2))
            End Select

            FldTotalLen = FldTotalLen + tblfld(tb_2) 'longitud del índice completo
            'es una ayuda para obtener la localización de la llave primaria exacta
            primary_key(CInt(Val(Mid(tb_header, tb_1 + 31, 2)))) = tb_2

        Next tb_2

        For klc_1 = 1 To ClNum
            NumKlcFld(klc_1) = 0
        Next klc_1

        tbStr1(1) = Space(2)
        tbStr1(2) = Space(2)
        tbStr1(3) = Space(2)
        tbStr1(4) = Space(2)
        tbStr1(5) = Space(23)
        tbStr1(6) = Space(2)

        'leer los índices en el disco----------

        Seek(FNSA, NUMTABL * 33 + 1)
        ' Index-part slots are 33 bytes, read as 2+2+2+2+23+2 characters. Only slots starting with
        ' "I" are used; a slot starting below a space ends the list.
        For tb_1 = NUMTABL + 1 To CInt(LOF(FNSA)) \ 33

            tb_2 = 1

            Do
                FileGet(FNSA, tbStr1(tb_2))
                tb_2 = tb_2 + 1
            Loop Until tb_2 = 7

            If Left(tbStr1(1), 1) = "I" Then
                Field1 = tbStr1(1)
                Field2 = tbStr1(2)
                Field3 = tbStr1(3)
                Field4 = tbStr1(4)
                Field6 = tbStr1(6)

                ' The index number is the single character after "I". An index holds at most 5
                ' parts, the second dimension of NumField, OfeField and LenField.
                NumIndex = CInt(Val(Mid(Field1, 2)))
                NumKlcFld(NumIndex) = NumKlcFld(NumIndex) + 1


                ' When CAS(Field2) is zero, Field6 gives a primary-key position instead, mapped to
                ' its field number through primary_key.
                If CAS(Field2) > 0 Then
                    NumField(NumIndex, NumKlcFld(NumIndex)) = CAS(Field2)

                Else
                    NumField(NumIndex, NumKlcFld(NumIndex)) = primary_key(CInt(Field6))
                End If

                OfeField(NumIndex, NumKlcFld(NumIndex)) = CAS(Field3)
                LenField(NumIndex, NumKlcFld(NumIndex)) = CAS(Field4)


            ElseIf tbStr1(1) < " " Then

                Exit For

            End If
        Next tb_1

        FileClose(FNSA)


        'abrir el archivo .nsd
        FileClose(finum)

        On Error GoTo L4

        FileOpen(finum, FileName & ".NSd", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared, -1)


        NumRecs = CInt(LOF(finum)) \ FldTotalLen

        'contar el número de llaves que utilizaré
        For nrfld = 1 To ClNum
            MaxFdRc(nrfld) = 0
            For nrfldrc = 1 To NumKlcFld(nrfld)
                MaxFdRc(nrfld) = MaxFdRc(nrfld) + LenField(nrfld, nrfldrc)
            Next nrfldrc
            ' MaxFdRc(n) is the total key length of index n. Indexes must be numbered from 1
            ' without gaps: the first one with no parts ends the count.
            If MaxFdRc(nrfld) = 0 Then
                num_klcs = nrfld - 1
                Exit For

            End If
        Next nrfld

        filepath = FileName & ".NSC"

        If InMemory Then

            lenNSD = CInt(FileLen(FileName & ".NSd"))

            If (lenNSD > 1024 * 1024) Then lenNSD = 1024 * 1024

            If (lenNSD < 32767) Then lenNSD = 32768

            IdxData = New String(Chr(0), lenNSD)

            If IdxData = "" Then IdxData = New String(Chr(0), 32768)
            IdxFile = filepath

        End If

        create_index(finum, filepath, num_klcs, MaxFdRc)

        '-----------------------------
        'posición de cada campo de la llave dentro del registro
        Dim sizes(10, 10) As Integer
        For i = 1 To num_klcs
            For klcfld_1 = 1 To 5
                sizes(i, klcfld_1) = 0
                For klc_1 = 1 To NumField(i, klcfld_1) - 1
                    sizes(i, klcfld_1) = sizes(i, klcfld_1) + tblfld(klc_1)
                Next klc_1

                ' sizes holds the 1-based start of each key part inside a record: lengths of the
                ' earlier fields plus the part offset. It is used directly as a Mid start, so
                ' offsets count from 1. Example: field lengths 4, 8, 10 and a part at offset 1 of
                ' field 3 give 13.
                sizes(i, klcfld_1) = sizes(i, klcfld_1) + OfeField(i, klcfld_1)
            Next klcfld_1
        Next i

        ReDim Keys(num_klcs)

        ReDim mframe(0)
        'tamaño de lectura de la tabla
        ProgRecSize = (32768 \ FldTotalLen) * FldTotalLen
        FileClose(finum)
        FileOpen(finum, FileName & ".NSd", OpenMode.Binary)
        FiLen = CInt(LOF(finum))
        nrecs = FiLen \ FldTotalLen
        Seek(finum, 1)
        FileKey = Space(4)
        ' From here on errors go straight to the caller, without retries.
        On Error GoTo 0


        While (FiLen > 0)

            ' The last read shrinks to what is left; trailing bytes shorter than a record are read
            ' but never indexed.
            If FiLen < ProgRecSize Then ProgRecSize = FiLen

            num_regs = ProgRecSize \ FldTotalLen

            'leer del disco 32768 caracteres 32767 a 32768
            mframe(0) = Space(ProgRecSize)
            FileGet(finum, mframe(0))

            For tb_1 = 0 To num_regs - 1
                ' Ncrs2 is the 1-based record number across all reads, voided records included; it
                ' is what save_deleted_key receives.
                Ncrs2 = Ncrs2 + 1

                tbStr2 = tb_1 * FldTotalLen

                If Mid(mframe(0), tbStr2 + 1, 7) = "ANULADO" Then

                    save_deleted_key(Ncrs2)

                    'Number of deleted registers
                    mh.nreg_counter = mh.nreg_counter + 1
                    PutKeyDataMH(Key_File, 1, mh)
                Else

                    'Aquí inserto las llaves si el registro no está anulado
                    For klc_2 = 1 To num_klcs

                        Keys(klc_2) = ""
                        For klcfld_2 = 1 To 5
                            If LenField(klc_2, klcfld_2) = 0 Then
                                '''no hay campos en el indice
                                Exit For
                            End If

                            Keys(klc_2) = Keys(klc_2) & Mid(mframe(0), tbStr2 + sizes(klc_2, klcfld_2), LenField(klc_2, klcfld_2))
                        Next klcfld_2
                        ' Keys are stored uppercased, so lookups must uppercase their keys to
                        ' match.
                        Keys(klc_2) = UCase(Keys(klc_2))
                    Next klc_2
                    insert_keys(Keys)

                End If

            Next tb_1

            FiLen = FiLen - ProgRecSize

            RaiseEvent Progress(Ncrs2 * 100 \ nrecs)
        End While

        If InMemory Then
            NextPagePos = NextPagePos + PageSize
            DumpToDisk(Key_File)
        End If

        FileClose(finum)


        Exit Sub

' Every error in this routine comes here, including the 50225 and 50226 raised above. Resume
' retries the same statement, so a raised error repeats until the eleventh pass re-raises it as
' 50227 with the last description. ErrCharge is never reset, so the retries are shared by the
' whole call.
L4:
        ErrCharge = ErrCharge + 1
        If ErrCharge > 10 Then
            Err.Raise(50227, Description:=Err.Description)
        End If

        Resume

    End Sub


#End Region


    '----------------------------------------------------------------------
#End Region


#Region " Private "
#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Truncates FiName, then writes the main header, one index header per index and one zeroed
    ''' page per index. Index i's first page starts at FirstPagePos + (i-1)*PageSize, e.g. index 3
    ''' at FirstPagePos+2048.
    ''' </summary>
    Private Sub create_index(ByRef finum As Integer, ByRef FiName As String, ByRef NUMINDEX As Integer, ByRef idx_size() As Integer)
        Dim i As Integer
        Dim FirstPagePos As Integer

        For i = 0 To 6
            page_data(i) = New String(ChrW(0), PageSize)
        Next
        If Key_File = 0 Then
            Key_File = FreeFile()
        End If

        'Crear el archivo con el que trabajaremos
        FileClose(Key_File)
        FileOpen(Key_File, FiName, OpenMode.Output)
        FileClose(Key_File)
        If InMemory = False Then
            FileOpen(Key_File, FiName, OpenMode.Binary)
        End If
        'Escribimos el primer registro para que ocupe el espacio
        '-------------------------------------------------------
        Dim nextpage As Integer
        Dim CharData As String
        'Ok - Inicilizamos los datos principales del índice en memoria
        'Main index information

        mh.indexes = Chr(NUMINDEX)
        mh.page_size = PageSize
        mh.nreg_counter = 0
        mh.del_nreg_counter = 0
        mh.del_page_offset = 0
        Dim CharPos As Integer
        CharPos = 1
        PutKeyDataMH(Key_File, CharPos, mh)

        CharPos = CharPos + Len(mh)
        'Ok - Inicializamos cada uno de los índices

        FirstPagePos = ((NUMINDEX * Len(ih)) + Len(mh)) + 1

        For i = 1 To NUMINDEX
            nextpage = ((i - 1) * PageSize) + FirstPagePos
            ' The key length is stored as one character, so it must be 0-255.
            ih.index_lgth = Chr(idx_size(i))
            ih.first_page = nextpage
            PutKeyDataIH(Key_File, CharPos, ih)
            CharPos = CharPos + Len(ih)

            index_size(i) = idx_size(i)
            index_offset(i) = nextpage
            ' Each entry takes the key length plus 4 bytes, and 3 bytes per page are kept aside.
            ' Example: a 20-byte key gives 1021 \ 24 = 42 entries.
            MAX_IDXS_PER_PAGE(i) = (PageSize - 3) \ (index_size(i) + 4)

        Next i
        '------------------------------------------

        'Escribimos todas las páginas de todos los índices
        '-------------------------------------------------

        For i = 1 To NUMINDEX

            CharData = New String(ChrW(0), PageSize)
            PutKeyData(Key_File, index_offset(i), CharData)

        Next i

        ' This is the start of the last index's first page, not past it; the caller adds PageSize
        ' before dumping so that page is included.
        NextPagePos = index_offset(NUMINDEX)

    End Sub

    ''' <summary>
    ''' Same layout as create_index, but the file is always opened on disk and nreg_counter starts
    ''' at NumRecs.
    ''' </summary>
    Private Sub create_index2(ByVal FiName As String, ByVal NumIndex As Integer, ByVal idx_size() As Integer, ByVal NumRecs As Integer)
        Dim i As Integer
        Dim FirstPagePos As Integer

        For i = 0 To 6
            page_data(i) = New String(ChrW(0), PageSize)
        Next
        If Key_File = 0 Then
            Key_File = FreeFile()
        Else
            FileClose(Key_File)
        End If

        'Crear el archivo con el que trabajaremos
        FileOpen(Key_File, FiName, OpenMode.Output)
        FileClose(Key_File)
        FileOpen(Key_File, FiName, OpenMode.Binary)
        'Escribimos el primer registro para que ocupe el espacio
        '-------------------------------------------------------
        Dim nextpage As Integer
        Dim CharData As String
        'Ok - Inicilizamos los datos principales del índice en memoria
        'Main index information

        mh.indexes = Chr(NumIndex)
        mh.page_size = PageSize
        mh.nreg_counter = NumRecs
        mh.del_nreg_counter = 0
        mh.del_page_offset = 0
        Dim CharPos As Integer
        CharPos = 1
        PutKeyDataMH(Key_File, CharPos, mh)


        CharPos = CharPos + Len(mh)
        'Ok - Inicializamos cada uno de los índices


        FirstPagePos = ((NumIndex * Len(ih)) + Len(mh)) + 1

        For i = 1 To NumIndex
            nextpage = ((i - 1) * PageSize) + FirstPagePos
            ih.index_lgth = Chr(idx_size(i))
            ih.first_page = nextpage
            PutKeyDataIH(Key_File, CharPos, ih)
            CharPos = CharPos + Len(ih)
            index_size(i) = idx_size(i)
            index_offset(i) = nextpage
            MAX_IDXS_PER_PAGE(i) = (PageSize - 3) \ (index_size(i) + 4)

        Next i


        For i = 1 To NumIndex

            CharData = New String(ChrW(0), PageSize)
            PutKeyData(Key_File, index_offset(i), CharData)

        Next i

        NextPagePos = index_offset(NumIndex)

    End Sub

    'purpose: take a list of keys and make it disapear from the index files
    'Keys(), is a one-based list of keys

    Private Sub delete_key(ByRef Keys() As String, ByRef RecNo As Integer)
        Dim i As Integer, res As Integer, HM As Integer, HIH As Integer, CharPos As Integer
        Dim Data As String, Key_File_Name As String

        'Verificar que existan todas las llaves
        'antes de borrarlas
        For i = 1 To UBound(Keys)
            ' This pass only checks, and ErroIdx must be 0 on entry. If any index lacks the key
            ' for RecNo, nothing is removed and ErroIdx stays 6.
            res = search_exact_key(i, Keys(i), RecNo)

            If ErroIdx <> 0 Then
                ErroIdx = 6
                Exit For
            End If

            If res <> RecNo Then
                ErroIdx = 6
                Exit For
            End If
        Next

        'si hubo error en alguna búsqueda
        If ErroIdx = 6 Then Exit Sub

        For i = 1 To UBound(Keys)
            res = search_exact_key(i, Keys(i), RecNo)
            remove_key(i, bottom_node)
        Next

        ' After the removals, ErroIdx equal to 16 rebuilds the file empty: headers
        ' kept with counters zeroed, file truncated, and one zeroed page per index written back at
        ' the first_page positions create_index set.
        If ErroIdx = 16 Then

            GetKeyDataMH(Key_File, 1, mh)

            'Actualizar los contadores antes de salir
            mh.nreg_counter = 0 'la actualización está en UpdNoReg()
            mh.del_nreg_counter = 0
            mh.del_page_offset = 0
            PutKeyDataMH(Key_File, 1, mh)

            HM = Asc(mh.indexes)
            HIH = Len(mh) + (Len(ih) * HM)

            ' Header bytes are read before truncation so they survive it.
            Data = Space(HIH)
            GetKeyDataEx(Key_File, 1, Data)

            Unlock(Key_File) ' solo ADO
            FileClose(Key_File)
            Key_File_Name = idx_file_name

            ' idx_file_name must name the file Key_File had open; opening for Output empties it.
            FileOpen(Key_File, Key_File_Name, OpenMode.Output)
            FileClose(Key_File)

            FileOpen(Key_File, Key_File_Name, OpenMode.Binary, , OpenShare.Shared, -1)

            Lock(Key_File) ' solo ADO

            CharPos = 1
            PutKeyData(Key_File, CharPos, Data)
            CharPos = CharPos + Len(Data)

            page_data(0) = New String(ChrW(0), Len(page_data(0)))

            For i = 1 To HM
                PutKeyData(Key_File, CharPos, page_data(0))
                CharPos = CharPos + Len(page_data(0))
            Next

            ErroIdx = 0
        Else
            save_deleted_key(RecNo)
        End If

    End Sub

    'sub to write the progressive file in disk when the progressive file is
    'opened in memory before reading the .nsd file to index
    Private Sub DumpToDisk(ByRef Key_File As Integer)


        Dim Lendata As Integer
        Dim datafd As Integer
        Dim LastPos As Integer

        'Tomo el apuntador al byte físico donde están los primeros datos


        FileClose(Key_File)
        FileOpen(Key_File, IdxFile, OpenMode.Binary) '

        'Escribo en disco la informacion de las primeras 5 posiciones
        Mid(IdxData, 1) = mh.indexes
        ' The main header goes into the buffer at fixed positions 1, 2, 4, 8 and 12, so the
        ' on-disk layout must match.
        Mid(IdxData, 2, 2) = CVDMKD.MKI(mh.page_size)
        Mid(IdxData, 4, 4) = CVDMKD.MKL(mh.nreg_counter)
        Mid(IdxData, 8, 4) = CVDMKD.MKL(mh.del_nreg_counter)
        Mid(IdxData, 12, 4) = CVDMKD.MKL(mh.del_page_offset)
        'dejo a partir de la posición abierta en KEY_FIle sin modificar

        LastPos = NextPagePos - 1
        Lendata = 32767
        datafd = 1
        ' Writes the buffer from byte 1 up to just below NextPagePos in chunks of at most 32767
        ' characters.
        While datafd <= LastPos
            If LastPos - Lendata < datafd Then
                Lendata = LastPos - datafd + 1
            End If
            FilePut(Key_File, Mid(IdxData, datafd, Lendata), datafd)
            datafd = datafd + Lendata
        End While

        IdxData = "" 'quitar toda la informacion del string
        InMemory = False
    End Sub

#End Region


End Class

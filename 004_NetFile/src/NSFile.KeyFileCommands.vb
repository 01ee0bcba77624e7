Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic


Imports System




Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class NSFile
	
	''' <summary>
	''' Only the values 0 and 63 are set in these methods, and get_next_available_key compares it
	''' with 63.
	''' </summary>
	Private funct As Integer
	
	
    '----------------------------------------------------------------------------------------------------------------
    Private Sub fabs_emulate(ByRef TextXX As String, ByRef NregXX As Long, ByRef ErroXX As Integer)
        On Error GoTo ErrHand
        NregXX = 0
        TextXX = UCase(TextXX)
        ErroIdx = 0

        Dim tok() As String
        Dim initial_column As Integer, ending_column As Integer, response_column As Integer
        Dim initial_column1 As Integer
        Dim initial_column2 As Integer

        Dim INIZIO As Integer
        Dim FINE As Integer
        Dim RESPONSE As Integer
        Dim effettivo_RESPONSE As Long

        Dim name As String
        Dim name1 As String
        Dim rango As Integer, tia As Integer
        Dim throw_err As Integer
        Dim key_locked As Boolean


        Dim istr As String, sotr() As String, restr As String
        Dim istr2() As String

        Dim separatore As String
        If (Asc(TextXX) = 47) Then
            separatore = "/"
            TextXX = Mid(TextXX, 2)
        Else
            separatore = "\"
        End If

        ' Dispatch is on the ASCII code of the first letter: N 78, A 65, C 67, D 68, E 69, F 70, G
        ' 71, I 73, K 75, L 76, O 79, P 80, R 82, S 83, T 84. An empty TextXX makes Asc fail, and
        ' that error goes through the retry path in ErrHand.
        Select Case Asc(TextXX)
            Case 78 'GET NEXT $NSN\"   ' SUCCESSIVO
                ' Mid from 3 skips the letter and one separator, so "N\5" gives FINE 5.
                FINE = VAL(Mid(TextXX, 3))
                NregXX = get_next()
            Case 65   'ARES
                ' Each column is the position just after the next separator, searched from one
                ' past the previous column. Val reads only the leading digits, so a field needs no
                ' end position. For "A\2\40\1\KEY" the columns are 3, 5, 8 and 10, giving INIZIO
                ' 2, effettivo_RESPONSE 40, FINE 1 and istr "KEY". A missing separator makes InStr
                ' return 0, so that column becomes 1 and Val of the whole command gives 0.
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                initial_column1 = InStr((response_column + 1), TextXX, separatore) + 1

                INIZIO = VAL(Mid(TextXX, initial_column))
                effettivo_RESPONSE = VAL(Mid(TextXX, ending_column))
                FINE = VAL(Mid(TextXX, response_column))
                ' istr is everything after the fourth separator, so the key text may itself hold
                ' separators.
                istr = Mid(TextXX, initial_column1)
                NregXX = search_next_after(INIZIO, istr, effettivo_RESPONSE)
            Case 67   'CICLO  'search for key  and CAUSA PURULENTA
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                initial_column1 = InStr((response_column + 1), TextXX, separatore) + 1
                initial_column2 = InStr((initial_column1 + 1), TextXX, separatore) + 1
                ' The first field is split into name, all but its last four characters, and name1,
                ' those four. For "C\DATA.NSC\..." ending_column is 12, so name is "DATA" and
                ' name1 ".NSC". FINE is read after the fifth separator.
                name = Mid(TextXX, initial_column, ending_column - initial_column - 5)
                name1 = Mid(TextXX, initial_column + ending_column - initial_column - 5, 4)
                FINE = VAL(Mid(TextXX, initial_column2))
                ' TextXX holds the base name during the rebuild and is restored afterwards on the
                ' normal path. If an error ends the command first, the caller's string keeps the
                ' base name.
                restr = TextXX
                TextXX = name
                ' funct is 63 while cladepur2 builds the keys, so the numbers of voided records
                ' are not handed to live ones; it is cleared afterwards so later inserts reuse them.
                funct = 63
                Call cladepur2(FINE, name)
                funct = 0
                Call open_index(name & name1, OpenAccess.Default)
                TextXX = restr
            Case 68   '---- Delete    \idx no\ndx\idx tag\val idx

                sotr = Split(TextXX, "\")
                ' For "D\12\X\7\K1\K2" RESPONSE is 12 and FINE 7, and istr2(1) and istr2(2) get K1
                ' and K2. istr2(0) stays empty, so delete_key receives the key values from index
                ' 1.
                RESPONSE = VAL(sotr(1))
                FINE = VAL(sotr(3))
                tia = UBound(sotr) - 3
                ReDim istr2(tia)
                For rango = 1 To tia
                    istr2(rango) = sotr(rango + 3)
                Next rango

                ' The whole file is locked for the update. key_locked stays True until it is
                ' unlocked, so fofout unlocks it when the update fails.
                FileLock(Key_File)
                key_locked = True
                Call delete_key(istr2, RESPONSE)
                FileUnlock(Key_File)
                key_locked = False

            Case 69  '-----  E  search_previous_before
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                initial_column1 = InStr((response_column + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                effettivo_RESPONSE = VAL(Mid(TextXX, ending_column))
                FINE = VAL(Mid(TextXX, response_column))
                istr = Mid(TextXX, initial_column1)
                NregXX = search_previous_before(INIZIO, istr, effettivo_RESPONSE)
            Case 70
                '---- first
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                FINE = VAL(Mid(TextXX, ending_column))
                NregXX = get_first(INIZIO)
            Case 71
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                FINE = VAL(Mid(TextXX, ending_column))
                istr = Mid(TextXX, response_column)
                NregXX = search_generic(INIZIO, istr)
            Case 73   'insert whole key and dati

                sotr = Split(TextXX, "\")
                ' For "I\4\A\B" FINE is 4 and istr2 holds A and B at indexes 1 and 2, with index 0
                ' empty, as in the delete command.
                FINE = VAL(sotr(1))
                tia = UBound(sotr) - 1
                ReDim istr2(tia)
                For rango = 1 To tia
                    istr2(rango) = sotr(rango + 1)
                Next rango

                FileLock(Key_File)
                key_locked = True
                Call insert_keys(istr2)
                FileUnlock(Key_File)
                key_locked = False

            Case 75  'CLOSE FILE WRAPPER
                FileClose(Key_File)
                Key_File = 0
            Case 76  '  L last page
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                FINE = VAL(Mid(TextXX, ending_column))
                NregXX = get_last(INIZIO)

            Case 79   ' OPEN DD
                ' The command needs at least four fields. The last three characters of tok(1) are
                ' replaced by NSC, so "DATA.DAT" opens "DATA.NSC". tok(2) and tok(3) are converted
                ' implicitly under Option Strict Off, tok(3) as the access mode. With fewer fields
                ' the index error ends through the retry path in ErrHand.
                tok = Split(TextXX, separatore)
                name = tok(1)
                Mid(name, Len(name) - 2, 3) = "NSC"
                FINE = tok(2)

                Call open_index(name, tok(3))
            Case 80   ' P prior
                FINE = VAL(Mid(TextXX, 3))
                NregXX = get_previous()
            Case 82   ' R replace key
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                initial_column1 = InStr((response_column + 1), TextXX, separatore) + 1
                initial_column2 = InStr((initial_column1 + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                effettivo_RESPONSE = VAL(Mid(TextXX, ending_column))
                FINE = VAL(Mid(TextXX, response_column))
                ' For "R\1\33\0\OLD\NEW" the columns are 3, 5, 8, 10 and 14. istr is taken with an
                ' explicit length, 14 - 10 - 1 = 3, so it is "OLD" and stops before the fifth
                ' separator, and name1 is the rest, "NEW".
                istr = Mid(TextXX, initial_column1, (initial_column2 - initial_column1 - 1))
                name1 = Mid(TextXX, initial_column2)
                FileLock(Key_File)
                key_locked = True
                Call replace_key(INIZIO, effettivo_RESPONSE, istr, name1)
                FileUnlock(Key_File)
                key_locked = False

            Case 83   'SEARCH_KEY
                initial_column = InStr(TextXX, separatore) + 1
                ending_column = InStr((initial_column + 1), TextXX, separatore) + 1
                response_column = InStr((ending_column + 1), TextXX, separatore) + 1
                INIZIO = VAL(Mid(TextXX, initial_column))
                FINE = VAL(Mid(TextXX, ending_column))
                istr = Mid(TextXX, response_column)
                NregXX = search_key(INIZIO, istr)
            Case 84
                initial_column = InStr(TextXX, separatore) + 1
                ' IdxTableDir gets the rest of the command after the first separator, already
                ' upper-cased.
                IdxTableDir = Mid(TextXX, initial_column)

            Case Else
        End Select
fofout:
        If key_locked Then key_locked = False : FileUnlock(Key_File)
        ' Copying here lets codes from the called routines and from ErrHand both reach the caller.
        ErroXX = ErroIdx
        Exit Sub

ErrHand:
        ' Error 52 gives 100, 63 gives 101, and 50224 gives 102. Any other error goes back to the
        ' failing statement through Resume, and gives 102 on the 500th try.
        If Err.Number = 52 Then 'file number error
            ErroIdx = 100

            Resume fofout
        End If
        If Err.Number = 63 Then ' bad record number

            ErroIdx = 101
            Resume fofout
        End If

        If Err.Number = 50224 Then

            ErroIdx = 102
            Resume fofout

        End If


        ' throw_err is local to this call, so the count builds up over the Resume retries of one
        ' command and starts again at 0 for the next.
        throw_err = throw_err + 1
        If (throw_err Mod 500) = 0 Then ErroIdx = 102 : Resume fofout
        If throw_err > 1000 Then
            ErroIdx = 100
            Resume fofout
        End If


        ' Resume runs the failing statement again, so a lasting failure repeats until the count
        ' above ends it.
        Resume
    End Sub

    ''' <summary>
    ''' Descends from the root page, always taking entry 0. KeyOffsets keeps the page offset of each
    ''' level and node_pointer keeps the entry used there. get_next and get_previous walk from this
    ''' path. Byte 1 of a page is 0 on a leaf, and bytes 2-3 hold the entry count.
    ''' </summary>
    Private Function get_first(ByRef idxnum As Integer) As Integer

        ' Level 0 is the root page of index idxnum.
        KeyOffsets(0) = index_offset(idxnum)
        Dim actual_key_offset As Integer
        Dim ii As Integer
        actual_key_offset = index_size(idxnum) + 4
        ' KEY_SIZE is shared, so setting it here fixes the entry size that get_next and
        ' get_previous use afterwards.
        KEY_SIZE = index_size(idxnum)
        ii = 0
        Do While 1
            Call GetKeyData(Key_File, KeyOffsets(ii), ii)
            node_records(ii) = CVI(Mid(page_data(ii), 2, 2))
            node_pointer(ii) = 0
            ' An empty page at any level ends the descent with ErroIdx 16 and 0, and bottom_node
            ' keeps its earlier value.
            If node_records(ii) = 0 Then
                ErroIdx = 16
                get_first = 0
                Exit Do
            End If
            If Asc(page_data(ii)) = 0 Then
                ' Entries start at byte 4, each KEY_SIZE key bytes and then a 4-byte long, so
                ' entry 0's long is at 4 + KEY_SIZE. On a leaf the long is a record number, on an
                ' inner page a child page offset.
                get_first = CVL(Mid(page_data(ii), 4 + KEY_SIZE, 4))
                ' Remembers the leaf level so get_next and get_previous know where to move.
                bottom_node = ii
                Exit Do
            Else
                KeyOffsets(ii + 1) = CVL(Mid(page_data(ii), 4 + KEY_SIZE, 4))
                ii = ii + 1
            End If

        Loop
    End Function
    ''' <summary>
    ''' Mirror of get_first that takes the last entry on each page, with node_pointer at count - 1.
    ''' Entry n's long is at 4 + n * (KEY_SIZE + 4) + KEY_SIZE, so with KEY_SIZE 10 and 3 entries,
    ''' entry 2's long is at 42.
    ''' </summary>
    Private Function get_last(ByRef idxnum As Integer) As Integer

        KeyOffsets(0) = index_offset(idxnum)

        Dim actual_key_offset As Integer
        Dim ii As Integer
        actual_key_offset = index_size(idxnum) + 4
        KEY_SIZE = index_size(idxnum)
        ii = 0
        Do While 1
            Call GetKeyData(Key_File, KeyOffsets(ii), ii)
            node_records(ii) = CVI(Mid(page_data(ii), 2, 2))
            node_pointer(ii) = CVI(Mid(page_data(ii), 2, 2)) - 1
            If node_records(ii) = 0 Then
                ErroIdx = 16
                get_last = 0
                Exit Do
            End If
            If Asc(page_data(ii)) = 0 Then
                get_last = CVL(Mid(page_data(ii), 4 + (actual_key_offset * (CVI(Mid(page_data(ii), 2, 2)) - 1)) + KEY_SIZE, 4))
                bottom_node = ii
                Exit Do
            Else
                KeyOffsets(ii + 1) = CVL(Mid(page_data(ii), 4 + (actual_key_offset * (CVI(Mid(page_data(ii), 2, 2)) - 1)) + KEY_SIZE, 4))
                ii = ii + 1
            End If

        Loop
    End Function
    ''' <summary>
    ''' Moves one entry forward on the leaf at bottom_node. When the leaf is used up, get_next_page
    ''' advances the level above and loads the next leaf into page_data(boh). ErroIdx 15 means the
    ''' end of the index, and the pointer stays on the last entry, so the last record number comes
    ''' back again.
    ''' </summary>
    Private Function get_next() As Long


        ErroIdx = 0
        Dim boh As Integer
        boh = bottom_node
        Dim enres As Integer

        ' The count is read before get_next_page. When 15 comes back, the leaf buffer has not been
        ' replaced, so this count still fits it.
        enres = CVI(Mid(page_data(boh), 2, 2))

        ' For a leaf of 3 entries with the pointer at 2, the pointer becomes 3, which is not below
        ' 3, so the next leaf is needed.
        node_pointer(boh) = node_pointer(boh) + 1
        If node_pointer(boh) < enres Then

        Else
            get_next_page(boh - 1)
            If ErroIdx = 15 Then
                node_pointer(boh) = enres - 1
                If node_pointer(boh) < 0 Then node_pointer(boh) = 0
            Else
                node_pointer(boh) = 0
            End If
        End If

        get_next = CVL(Mid(page_data(boh), 4 + (node_pointer(boh) * (KEY_SIZE + 4)) + KEY_SIZE, 4))

    End Function
    ''' <summary>
    ''' Gives the record number for a new record, stored in NREG as well as returned. The main
    ''' header at offset 1 is read, read from the file only when InMemory is off, then changed and
    ''' written back.
    ''' </summary>
    Private Function get_next_available_key() As Integer
        Dim nv As Integer, npage As Integer, np As Integer, r As Integer, ro As Integer


        Call GetKeyDataMH(Key_File, 1, mh)

        If funct <> 63 And mh.del_nreg_counter > 0 Then
            mh.del_nreg_counter = mh.del_nreg_counter - 1


            nv = 255
            ' Deleted numbers are kept 255 to a page in a chain: 255 longs in bytes 1-1020 and the
            ' next page offset at byte 1021. After the decrement, 299 gives npage 2, so one link
            ' is followed, and slot 44 (bytes 177-180) is read.
            npage = mh.del_nreg_counter \ nv + 1
            np = mh.del_page_offset
            For r = 1 To npage - 1
                ' This uses page_data(0), so the root page loaded by an earlier descent is no
                ' longer in that buffer.
                Call GetKeyData(Key_File, np, 0)
                np = CVL(Mid(page_data(0), (nv * 4) + 1, 4))
            Next r
            Call GetKeyData(Key_File, np, 0)
            ro = mh.del_nreg_counter Mod nv
            NREG = CVL(Mid(page_data(0), (ro * 4) + 1, 4))
            Mid(page_data(0), (ro * 4) + 1, 4) = MKL(0)
        Else
            NREG = mh.nreg_counter + 1
            mh.nreg_counter = NREG
        End If

        Call PutKeyDataMH(Key_File, 1, mh)
        get_next_available_key = NREG
    End Function
    '----------------------------------------------------------------------------------------------------------
    Private Function get_next_available_page(ByRef Key_File As Integer) As Integer

        If InMemory Then

            NextPagePos = NextPagePos + PageSize
            If NextPagePos + PageSize > Len(IdxData) Then
                If Len(IdxData) > 60000000 Then
                    Call DumpToDisk(Key_File)
                    GoTo put_on_file
                End If
                ' The handler covers only the concatenation, where a large string can fail to
                ' allocate.
                On Error GoTo ByteCeETroppi
                IdxData = IdxData & New String(Chr(0), 1024 * 1024)
                On Error GoTo 0
            End If
            get_next_available_page = NextPagePos
            Exit Function
        End If
put_on_file:
        get_next_available_page = LOF(Key_File) + 1
        Exit Function
ByteCeETroppi:
        Call DumpToDisk(Key_File)
        Resume put_on_file
    End Function
    '-----------------------------------------------------------------------------
    Private Sub get_next_page(ByRef Pcounter As Integer)
        If Pcounter < 0 Then
            ErroIdx = 15
            Exit Sub
        End If
        Call GetKeyData(Key_File, KeyOffsets(Pcounter), Pcounter)
        node_pointer(Pcounter) = node_pointer(Pcounter) + 1
        Dim enres As Integer
        enres = CVI(Mid(page_data(Pcounter), 2, 2))
        If node_pointer(Pcounter) < enres Then

        Else
            get_next_page(Pcounter - 1)
            If ErroIdx = 15 Then
                node_pointer(Pcounter) = enres - 1
                Exit Sub
            End If
        End If

        KeyOffsets(Pcounter + 1) = CVL(Mid(page_data(Pcounter), 4 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE, 4))

        Call GetKeyData(Key_File, KeyOffsets(Pcounter + 1), Pcounter + 1)
        node_pointer(Pcounter + 1) = 0
    End Sub
    ''' <summary>
    ''' Mirror of get_next: at the start of a leaf, get_previous_page loads the previous leaf and
    ''' its last entry is taken. ErroIdx 13 means the beginning was passed, and the pointer stays at
    ''' 0, so the first record number comes back again.
    ''' </summary>
    Private Function get_previous() As Integer
        ErroIdx = 0

        Dim boh As Integer
        boh = bottom_node
        node_pointer(boh) = node_pointer(boh) - 1
        If node_pointer(boh) < 0 Then
            get_previous_page((boh - 1))
            If ErroIdx = 13 Then
                node_pointer(boh) = 0
            Else
                node_pointer(boh) = CVI(Mid(page_data(boh), 2, 2)) - 1
            End If
        Else
        End If

        get_previous = CVL(Mid(page_data(boh), 4 + node_pointer(boh) * (KEY_SIZE + 4) + KEY_SIZE, 4))


    End Function
    '-----------------------------------------------------------------------------
    Private Sub get_previous_page(ByRef Pcounter As Integer)
        If Pcounter < 0 Then
            ErroIdx = 13
            Exit Sub
        End If

        Call GetKeyData(Key_File, KeyOffsets(Pcounter), Pcounter)
        node_pointer(Pcounter) = node_pointer(Pcounter) - 1
        If node_pointer(Pcounter) < 0 Then

            get_previous_page((Pcounter - 1))
            If ErroIdx = 13 Then
                node_pointer(Pcounter) = 0
                Exit Sub
            End If
        Else
        End If

        KeyOffsets(Pcounter + 1) = CVL(Mid(page_data(Pcounter), 4 + node_pointer(Pcounter) * (KEY_SIZE + 4) + KEY_SIZE, 4))

        Call GetKeyData(Key_File, KeyOffsets(Pcounter + 1), Pcounter + 1)
        node_pointer(Pcounter + 1) = CVI(Mid(page_data(Pcounter + 1), 2, 2)) - 1
    End Sub

    '------------------------------------------------------------------------------
    Private Sub GetKeyDataIH(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As index_header)
        Dim throw_err As Integer

        If InMemory Then
            xPData.index_lgth = Mid(IdxData, xKeyOffset, 1)
            xPData.first_page = CVL(Mid(IdxData, xKeyOffset + 1, 4))
        Else
            On Error GoTo ghost
            FileGet(xKeyFile, xPData, xKeyOffset)
        End If
        Exit Sub
ghost:
        throw_err = throw_err + 1
        If (throw_err Mod 100) = 0 Then Err.Raise(50224, , Err.Description)
        If throw_err > 1000 Then
            Resume Next
        Else
            Resume
        End If
    End Sub
    ''' <summary>
    ''' With InMemory set it leaves xPData unchanged. File reads are retried as in GetKeyDataIH.
    ''' </summary>
    Private Sub GetKeyDataMH(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As main_header)
        Dim throw_err As Integer

        If Not InMemory Then
            On Error GoTo ghost
            FileGet(xKeyFile, xPData, xKeyOffset)
        End If
        Exit Sub
ghost:
        throw_err = throw_err + 1
        If (throw_err Mod 100) = 0 Then Err.Raise(50224, , Err.Description)
        If throw_err > 1000 Then
            Resume Next
        Else
            Resume
        End If
    End Sub
    ''' <summary>
    ''' Reads as many characters as xPData already holds, so the caller sizes the string first. In
    ''' memory, LSet pads a short read with spaces to that length.
    ''' </summary>
    Private Sub GetKeyDataEx(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As String)
        Dim throw_err As Integer

        If InMemory Then
            xPData = LSet(Mid(IdxData, xKeyOffset, Len(xPData)), Len(xPData))
        Else
            On Error GoTo ghost
            FileGet(xKeyFile, xPData, xKeyOffset, False)
        End If
        Exit Sub
ghost:
        throw_err = throw_err + 1
        If (throw_err Mod 100) = 0 Then Err.Raise(50224, , Err.Description)
        If throw_err > 1000 Then
            Resume Next
        Else
            Resume
        End If
    End Sub
    ''' <summary>
    ''' page_data(pcounterx) is the buffer for one tree level. In memory, PageSize characters of
    ''' IdxData at Key_Offset are fitted to the buffer's current length by LSet. Errors 52 and 63
    ''' are raised again at once with source NSIDX, and fabs_emulate turns them into 100 and 101.
    ''' Other errors are retried.
    ''' </summary>
    Private Sub GetKeyData(ByRef Key_File As Integer, ByRef Key_Offset As Integer, ByRef pcounterx As Integer)
        Dim throw_err As Integer

        If InMemory Then
            page_data(pcounterx) = LSet(Mid(IdxData, Key_Offset, PageSize), Len(page_data(pcounterx)))
        Else
            On Error GoTo ghost
            FileGet(Key_File, page_data(pcounterx), Key_Offset, False)
        End If
        Exit Sub
ghost:
        If Err.Number = 52 Or Err.Number = 63 Then
            Err.Raise(Err.Number, "NSIDX", Err.Description)
            Exit Sub
        End If
        throw_err = throw_err + 1
        If (throw_err Mod 100) = 0 Then Err.Raise(50224, , Err.Description)
        If throw_err > 1000 Then
            Resume Next
        Else
            Resume
        End If
    End Sub
    ''' <summary>
    ''' The descent records the page offset of each level in KeyOffsets. When InsertKey returns
    ''' False, new_page is called with the leaf's level.
    ''' </summary>
    Private Sub ins_key(ByRef Key As Integer, ByRef dato As String, ByRef NNreg As Long)

        Dim actual_key_offset As Integer
        Dim ii As Integer
        Dim er As Boolean
        ii = 0
        KeyOffsets(ii) = index_offset(Key)
        actual_key_offset = index_size(Key) + 4
        KEY_SIZE = index_size(Key)
        Do While 1
            Call GetKeyData(Key_File, KeyOffsets(ii), ii)
            ' At a leaf the key is inserted. Otherwise the path continues down through the child
            ' chosen by insert_findpath.
            If Asc(page_data(ii)) = 0 Then
                er = InsertKey(Key_File, ii, MAX_IDXS_PER_PAGE(Key), actual_key_offset, KeyOffsets(ii), dato, NNreg)
                If er = False Then Call new_page(Key, ii)
                Exit Do
            Else
' ricerca del pointer per la pagina subordinata
                KeyOffsets(ii + 1) = insert_findpath(ii, dato, actual_key_offset)
' e si continua sulla pagina subordinata
                ii = ii + 1
            End If
        Loop

    End Sub

End Class 

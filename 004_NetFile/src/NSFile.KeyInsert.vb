' Maintains the tree-shaped key index of NSFile. Pages are held as strings in page_data, one
' buffer per tree level with the root at 0. Each page has a level byte, a 2-byte entry count at
' bytes 2-3, and fixed-width entries from byte 4, each a key followed by a 4-byte record number or
' child page offset. Inserts write an entry at its sorted slot, copy a new first key up into
' ancestor pages, and call new_page when a page fills; new_page splits it and pushes a separator
' into the parent, growing a new root when needed. Removal shifts entries out and recurses upward
' when a page empties, and freed record numbers go into a linked chain of pages counted in the
' main header. Shared fields such as KEY_SIZE, CheckBottomRec, ErroIdx, node_pointer and
' bottom_node carry state between calls, so a search must position node_pointer and bottom_node
' before an insert or removal.
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices

Partial Public Class NSFile

#Region "Module Level Declarations"

#End Region

    ''' <summary>
    ''' Binary-searches page Pcounter for dato and returns the 4-byte pointer stored after the
    ''' chosen key, recording the chosen slot in node_pointer(Pcounter) for the rest of the insert
    ''' path. The slot is the last entry whose key is not greater than dato, or 0 when dato is below
    ''' every key. For keys B, D, F and dato E: pivot 1 (D) moves lower to 1, the bounds are now
    ''' adjacent, E is below F but above D, so x is 1.
    ''' </summary>
    Private Function insert_findpath(ByRef Pcounter As Integer, ByRef dato As String, ByRef Data_Key_Lgth As Integer) As Integer

        Dim NReg As Integer
        Dim temp_nrecords, lower, pivot, upper As Integer
        Dim x As Integer

        temp_nrecords = CVI(Mid(page_data(Pcounter), 2, 2))

        lower = 0
        upper = temp_nrecords - 1

        Do
            pivot = (upper - lower) \ 2 + lower

            ' On an exact hit the scan moves forward past equal keys, so among duplicates the last
            ' one is chosen and a new copy goes after it.
            If dato = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then  'this may be a good way
                Do ' check for duplicates
                    pivot = pivot + 1 'move forward
                    If pivot = temp_nrecords Then
                        x = temp_nrecords - 1
                        Exit Do
                    ElseIf dato <> Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then
                        x = pivot - 1
                        Exit Do
                    End If
                Loop
                Exit Do
            End If

            If dato < Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then
                upper = pivot
            Else
                lower = pivot
            End If
            ' Halving continues while the bounds are more than one apart. Once they are adjacent,
            ' upper is tried first, then lower, and a dato below both falls back to the slot
            ' before lower.
            If upper - lower > 1 Then
            Else
                If dato >= Mid(page_data(Pcounter), 4 + Data_Key_Lgth * upper, KEY_SIZE) Then
                    x = upper : Exit Do
                ElseIf dato > Mid(page_data(Pcounter), 4 + Data_Key_Lgth * lower, KEY_SIZE) Then
                    x = lower : Exit Do
                Else
                    If lower > 0 Then
                        x = lower - 1 : Exit Do
                    Else
                        x = 0 : Exit Do
                    End If
                End If
            End If
        Loop

        ' CheckBottomRec is set when slot 0 was chosen and the page's first two keys are equal;
        ' insert_node and InsertKey read it to return False.
        CheckBottomRec = False
        If x = 0 Then
            If Mid(page_data(Pcounter), 4, KEY_SIZE) = Mid(page_data(Pcounter), 4 + Data_Key_Lgth, KEY_SIZE) Then
                CheckBottomRec = True
            End If
        End If

        NReg = CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * x + KEY_SIZE, 4))
        ' node_pointer punta al punto di branch
        node_pointer(Pcounter) = x

        insert_findpath = NReg
    End Function

    ''' <summary>
    ''' Adds one record to every index. A single record number from get_next_available_key is shared
    ''' by all keys, and Keys is read from element 1 so that Keys(i) belongs to index i.
    ''' </summary>
    Private Sub insert_keys(ByRef Keys() As String)

        Dim a, dato1 As String
        Dim NReg As Long
        Dim i As Integer

        NReg = get_next_available_key() 'valore da inserire come puntatore

        For i = 1 To UBound(Keys)
            a = Space(index_size(i))
            ' LSet pads the key with spaces, or cuts it, to exactly index_size(i) characters,
            ' because page comparisons read fixed KEY_SIZE slices.
            dato1 = LSet(Keys(i), Len(a))
            ins_key(i, dato1, NReg) 'inserisce la chiave
        Next i
    End Sub

    ''' <summary>
    ''' Inserts dato with record number nreg1 into index Key at the leaf reached by
    ''' search_exact_key, which sets bottom_node and node_pointer. The new entry goes one slot after
    ''' node_pointer, except in an empty root, where it goes at slot 0.
    ''' </summary>
    Private Sub insert_new_key(ByRef Key As Integer, ByRef dato As String, ByRef nreg1 As Long)
        Dim Pcounter, MaxRecs, NumRecs, NRecs, DKL As Integer
        Dim RecNo As Integer

        RecNo = search_exact_key(Key, dato, nreg1)

        ErroIdx = 0
        'bottom_node contiene la pagina corrente
        MaxRecs = MAX_IDXS_PER_PAGE(Key)
        Pcounter = bottom_node 'bottom_node contiene la pagina per ins
        NumRecs = CVI(Mid(page_data(Pcounter), 2, 2)) ' numero records

        'node_pointer = posizione occupare
        If NumRecs = 0 And Pcounter = 0 Then
            NRecs = 0
        Else
            NRecs = node_pointer(Pcounter) + 1
        End If

        DKL = index_size(Key) + 4

        ' Shifting the tail one entry to the right opens the slot. Mid$ assignment never lengthens
        ' the page string, so the last entry's bytes drop off the end; at NRecs = MaxRecs - 1 no
        ' shift is done.
        If MaxRecs - 1 > NRecs Then
            Mid$(page_data(Pcounter), 4 + DKL * (NRecs + 1)) = Mid(page_data(Pcounter), 4 + DKL * NRecs)
        End If
        ' insert new key
        Mid$(page_data(Pcounter), 4 + DKL * NRecs, DKL) = dato + MKL(nreg1)

        ' A new first entry changes this page's smallest key, so each ancestor's branch key is
        ' overwritten going up. Only KEY_SIZE characters are replaced, which leaves the stored
        ' child pointer intact, and the walk stops at the first ancestor whose branch slot is not
        ' 0.
        If NRecs = 0 Then
            Dim x As Integer
            For x = Pcounter - 1 To 0 Step -1
                GetKeyData(Key_File, KeyOffsets(x), x)
                Mid$(page_data(x), 4 + DKL * node_pointer(x), KEY_SIZE) = dato + MKL(nreg1)
                PutKeyData(Key_File, KeyOffsets(x), page_data(x))
                If node_pointer(x) <> 0 Then Exit For
            Next
        End If

        NumRecs = NumRecs + 1
        Mid$(page_data(Pcounter), 2, 2) = MKI(CShort(NumRecs))
        PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))

        ' A page that reaches MaxRecs entries is split at once, so a stored page does not stay
        ' full after this call.
        If MaxRecs = NumRecs Then
            new_page(Key, Pcounter)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a separator entry into page Pcounter one slot after node_pointer(Pcounter) and
    ''' writes the page at Key_Offset. It returns False when the page is now full, or when
    ''' CheckBottomRec is set below the root, which makes new_page split the parent.
    ''' </summary>
    Private Function insert_node(ByRef Key_File As Integer, ByRef Pcounter As Integer, ByRef MaxRecs As Integer, ByRef Data_Key_Lgth As Integer, ByRef Key_Offset As Integer, ByRef dato As String, ByRef nreg1 As Long) As Boolean
        Dim CanInsert As Boolean
        Dim NumRecs, NRecs, DKL As Integer

        ' KEY_SIZE is shared, so setting it from the entry width keeps later comparisons on this
        ' index's key width.
        KEY_SIZE = Data_Key_Lgth - 4

        NumRecs = CVI(Mid(page_data(Pcounter), 2, 2)) '2 Byte contatore dei record

        NRecs = node_pointer(Pcounter) + 1
        DKL = Data_Key_Lgth 'data key lenght

        If MaxRecs - 1 > NRecs Then
            Mid$(page_data(Pcounter), 4 + DKL * (NRecs + 1)) = Mid(page_data(Pcounter), 4 + DKL * NRecs)
        End If
        ' insert new key
        Mid$(page_data(Pcounter), 4 + DKL * NRecs, DKL) = dato + MKL(nreg1)

        NumRecs = NumRecs + 1
        Mid$(page_data(Pcounter), 2, 2) = MKI(CShort(NumRecs))
        PutKeyData(Key_File, Key_Offset, page_data(Pcounter))

        If MaxRecs = NumRecs Then
            CanInsert = False
        Else
            CanInsert = True
        End If

        ' At the root (Pcounter 0), only fullness decides the result.
        If CheckBottomRec = True And Pcounter > 0 Then
            CanInsert = False
        End If
        insert_node = CanInsert
    End Function

    ''' <summary>
    ''' Inserts Dato with pointer nreg1 into page Pcounter at its sorted slot, ordering by key and,
    ''' among equal keys, by ascending nreg1. It then updates ancestors, writes the page, and
    ''' returns False when the page is full or CheckBottomRec is set.
    ''' </summary>
    Private Function InsertKey(ByRef Key_File As Integer, ByRef Pcounter As Integer, ByRef MaxRecs As Integer, ByRef Data_Key_Lgth As Integer, ByRef Key_Offset As Integer, ByRef Dato As String, ByRef nreg1 As Long) As Boolean

        Dim CanInsert As Boolean
        Dim NumRecs As Integer
        Dim lower, pivot, upper, x As Integer
        Dim NReg As Long

        KEY_SIZE = Data_Key_Lgth - 4

        NumRecs = CVI(Mid(page_data(Pcounter), 2, 2)) ' 2 byte numero record

        Select Case NumRecs

            ' An empty page takes the entry at slot 0, and a one-entry page is decided by direct
            ' comparison.
            Case 0
                x = 0
            Case 1
                Select Case Dato
                    Case Is < Mid(page_data(Pcounter), 4, KEY_SIZE) ' minore del tutto
                        x = 0
                    Case Mid(page_data(Pcounter), 4, KEY_SIZE)    'record trovato
                        ' pivot has not been assigned yet and is 0, so this reads the record
                        ' number of entry 0.
                        If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot + KEY_SIZE, 4)) Then
                            x = 1
                        Else
                            x = 0
                        End If
                    Case Else
                        x = 1
                End Select

            Case Else
                lower = 0
                upper = NumRecs - 1

                ' con record gt 1 deve fare ricerca binaria
                Do
                    pivot = (upper - lower) \ 2 + lower
                    If Dato = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then  'this may be a good way

                        ' With an equal key and a larger nreg1, the scan moves forward to the
                        ' first entry with a different key or a larger record number, or to the
                        ' end of the page.
                        If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot + KEY_SIZE, 4)) Then

                            Do ' check for duplicates
                                pivot = pivot + 1 'move forward
                                If Dato <> Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then
                                    x = pivot
                                    Exit Do
                                ElseIf nreg1 < CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot + KEY_SIZE, 4)) Then
                                    x = pivot
                                    Exit Do
                                ElseIf pivot = NumRecs - 1 Then
                                    x = NumRecs
                                    Exit Do
                                End If
                            Loop
                        Else

                            ' chiave uguale e rec no piu piccolo deve risalire
                            Do ' check for duplicates
                                ' Otherwise the scan walks back until it meets a different key or
                                ' a smaller record number, and the entry is placed just after it.
                                pivot = pivot - 1

                                ' When the scan runs past the start of the page, the previous
                                ' entry is read through get_previous. If that entry holds a
                                ' different key, get_next steps back and the new key goes at
                                ' position 0.
                                If pivot < 0 Then 'nessuna corrispondenza parte il bottom record

                                    ' get_previous steps from the position held in bottom_node and
                                    ' node_pointer, so both are set to the first entry of this
                                    ' page before the call.
                                    node_pointer(Pcounter) = 0 '  ricostruisce node pointer
                                    bottom_node = Pcounter ' setta puntatore per la ricerca

                                    NReg = get_previous()

                                    NumRecs = CVI(Mid(page_data(Pcounter), 2, 2))
                                    If Dato <> Mid(page_data(Pcounter), 4 + Data_Key_Lgth * node_pointer(Pcounter), KEY_SIZE) Then

                                        NReg = get_next()
                                        node_pointer(Pcounter) = 0
                                        x = 0
                                        NumRecs = CVI(Mid(page_data(Pcounter), 2, 2))

                                        Exit Do

                                    Else
                                        ' An ErroIdx of 13 after get_previous ends the backward
                                        ' scan and places the entry at slot 0.
                                        If ErroIdx = 13 Then
                                            ErroIdx = 0
                                            x = 0
                                            Exit Do
                                        End If
                                        ' The previous position still holds an equal key, so pivot
                                        ' takes that position and the checks below run against it.
                                        pivot = node_pointer(Pcounter) ' stabilisce il pivot al record corrente

                                    End If
                                End If

                                If Dato <> Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then
                                    x = pivot + 1 : Exit Do
                                ElseIf nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot + KEY_SIZE, 4)) Then
                                    x = pivot + 1 : Exit Do
                                End If
                            Loop

                        End If

                        Exit Do

                    End If

                    If Dato < Mid(page_data(Pcounter), 4 + Data_Key_Lgth * pivot, KEY_SIZE) Then
                        upper = pivot
                    Else
                        lower = pivot
                    End If

                    ' Once the bounds are adjacent or equal, the slot is picked from the upper and
                    ' lower entries, with equal keys again ordered by nreg1. For keys A, C, E and
                    ' Dato D: pivot 1 sets lower to 1 and upper is 2; D is below E and above C, so
                    ' x is 2.
                    If upper - lower < 2 Or upper - lower = 0 Then

                        If Dato > Mid(page_data(Pcounter), 4 + Data_Key_Lgth * upper, KEY_SIZE) Then
                            x = upper + 1 : Exit Do
                        ElseIf Dato = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * upper, KEY_SIZE) Then
                            If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * upper + KEY_SIZE, 4)) Then
                                x = upper + 1
                            Else
                                x = upper
                            End If
                            Exit Do

                        ElseIf Dato = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * lower, KEY_SIZE) Then
                            If nreg1 > CVL(Mid(page_data(Pcounter), 4 + Data_Key_Lgth * lower + KEY_SIZE, 4)) Then
                                x = lower + 1
                                Exit Do
                            Else
                                x = lower
                                If lower > 0 Then
                                    Exit Do
                                End If

                            End If

                        ElseIf Dato > Mid(page_data(Pcounter), 4 + Data_Key_Lgth * lower, KEY_SIZE) Then
                            x = lower + 1 : Exit Do
                        Else
                            x = lower : Exit Do
                        End If
                    End If
                Loop

        End Select

        ' Inserimento chiave
        If MaxRecs - 1 > x Then
            ' Entries from slot x move one slot right, with the same end-of-page truncation as in
            ' insert_new_key.
            Mid$(page_data(Pcounter), 4 + Data_Key_Lgth * (x + 1)) = Mid(page_data(Pcounter), 4 + Data_Key_Lgth * x)
        End If
        Mid$(page_data(Pcounter), 4 + Data_Key_Lgth * x, Data_Key_Lgth) = Dato + MKL(nreg1)


        'node_pointer at this point contains the new record position in memory
        If x = 0 Then
            Dim y As Integer
            ' A new first entry is copied up as the branch key of each ancestor, stopping at the
            ' first ancestor whose branch slot is not 0; only the key part is written.
            For y = Pcounter - 1 To 0 Step -1
                GetKeyData(Key_File, KeyOffsets(y), y)
                Mid$(page_data(y), 4 + Data_Key_Lgth * node_pointer(y), KEY_SIZE) = Dato
                PutKeyData(Key_File, KeyOffsets(y), page_data(y))
                If node_pointer(y) <> 0 Then Exit For
            Next
        Else
            'we are here node_pointer(Pcounter) already contains the right number and not need to be reindexed
            CheckBottomRec = False
        End If


        NumRecs = NumRecs + 1

        Mid$(page_data(Pcounter), 2, 2) = MKI(CShort(NumRecs))
        PutKeyData(Key_File, Key_Offset, page_data(Pcounter))

        If MaxRecs = NumRecs Then
            CanInsert = False
        Else
            CanInsert = True
        End If

        ' CheckBottomRec can still be set here only when x was 0, because the other branch cleared
        ' it.
        If CheckBottomRec = True Then
            CanInsert = False
        End If

        InsertKey = CanInsert

    End Function

    ''' <summary>
    ''' Splits the full page Pcounter of index Key. The upper entries move to a newly allocated page
    ''' at the same level, and that page's first key goes into the parent as a separator;
    ''' page_data(Pcounter + 1) serves as the new page's buffer.
    ''' </summary>
    Private Sub new_page(ByRef Key As Integer, ByRef Pcounter As Integer)

        Dim DKL, NumRecs, x As Integer
        Dim compare_pivot As Integer
        Dim pivot_data As String
        Dim level_index, a As String
        Dim lower As Integer
        Dim tempptr As Integer
        Dim line1, line2 As Boolean

        DKL = index_size(Key) + 4
        level_index = Mid$(page_data(Pcounter), 1, 1)
        NumRecs = CVI(Mid(page_data(Pcounter), 2, 2))

        ' The split starts at the middle entry and moves back to the start of a run of equal keys,
        ' so a duplicate run is not divided; if the run reaches the page start, the middle is
        ' kept. For keys A, B, C, C, C, D: slot 3 holds C, slot 2 is also C and slot 0 is A, so
        ' the scan stops at B and the split moves to 2, sending C, C, C, D to the new page.
        compare_pivot = NumRecs \ 2


        pivot_data = Mid(page_data(Pcounter), 4 + DKL * compare_pivot, index_size(Key))

        line1 = pivot_data <> Mid(page_data(Pcounter), 4 + DKL * (compare_pivot - 1), index_size(Key))
        If line1 Then
        Else
            line2 = pivot_data = Mid(page_data(Pcounter), 4, index_size(Key))
            If line2 Then
            Else

                lower = compare_pivot - 2

                ' The scan cannot pass entry 0, because the check above found a different key
                ' there.
                Do While pivot_data = Mid(page_data(Pcounter), 4 + DKL * lower, index_size(Key))
                    lower = lower - 1
                Loop
                compare_pivot = lower + 1
            End If
        End If


        ' x entries move to the new page. The moved bytes plus DKL * compare_pivot zeros equal the
        ' old used length, so any older content in that used area of the buffer is cleared.
        x = NumRecs - compare_pivot


        Mid$(page_data(Pcounter + 1), 4) = Mid(page_data(Pcounter), 4 + DKL * compare_pivot, DKL * x) + New String(Chr(0), (DKL * compare_pivot))

        Mid$(page_data(Pcounter + 1), 1, 1) = level_index
        Mid$(page_data(Pcounter + 1), 2, 2) = MKI(CShort(x)) ' numero delle chiavi

        ' The new page gets a fresh offset and is written before the parent changes; pivot_data is
        ' reread as its first key to become the separator.
        KeyOffsets(Pcounter + 1) = get_next_available_page(Key_File)

        pivot_data = Mid(page_data(Pcounter + 1), 4, index_size(Key))

        PutKeyData(Key_File, KeyOffsets(Pcounter + 1), page_data(Pcounter + 1))

        ' The old page keeps the first compare_pivot entries, with the moved area zeroed and its
        ' count reduced.
        Mid$(page_data(Pcounter), 4 + DKL * compare_pivot) = New String(Chr(0), (DKL * x))

        Mid$(page_data(Pcounter), 1, 1) = level_index
        Mid$(page_data(Pcounter), 2, 2) = MKI(CShort(compare_pivot))

        ' Splitting the root keeps the root at its offset. The left half is copied to a new page
        ' at tempptr and the root buffer is reset with level byte 1. The root then gets two
        ' entries: the left half's first key pointing to tempptr at slot 0, and pivot_data
        ' pointing to the new right page at slot 1 (node_pointer(0) is 0).
        If Pcounter = 0 Then

            tempptr = get_next_available_page(Key_File)
            a = Mid(page_data(Pcounter), 4, index_size(Key))
            PutKeyData(Key_File, tempptr, page_data(0)) '
            page_data(Pcounter) = New String(Chr(0), Len(page_data(Pcounter)))
            Mid$(page_data(Pcounter), 1, 1) = Chr(1)

            If InsertKey(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), DKL, KeyOffsets(Pcounter), a, tempptr) Then
            End If

            node_pointer(Pcounter) = 0
            If insert_node(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), DKL, KeyOffsets(Pcounter), pivot_data, KeyOffsets(Pcounter + 1)) = True Then
            End If
        Else
            PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))
            ' Pcounter is ByRef, so the caller's counter also moves up to the parent; after the
            ' decrement, KeyOffsets(Pcounter + 2) is the new right page.
            Pcounter = Pcounter - 1

            ' The separator goes after the parent's branch slot, and a parent that cannot take
            ' more is split the same way, recursing up to the root.
            If insert_node(Key_File, Pcounter, MAX_IDXS_PER_PAGE(Key), DKL, KeyOffsets(Pcounter), pivot_data, KeyOffsets(Pcounter + 2)) = True Then
            Else
                new_page(Key, Pcounter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens index file FiName in shared binary mode, reads the main header and then one index
    ''' header per index, and sizes the page buffers and per-index limits from them.
    ''' </summary>
    Private Sub open_index(ByRef FiName As String, Optional ByVal Access As OpenAccess = OpenAccess.Default)
        Dim NIDX As Integer
        Dim counter, offset As Integer

        ' A nonzero Key_File is a handle from an earlier open, which is closed before a new file
        ' number is taken.
        If Key_File Then 'already open
            FileClose(Key_File)
            Key_File = FreeFile()
        Else
            Key_File = FreeFile()
        End If

        idx_file_name = FiName
        FileOpen(Key_File, FiName, OpenMode.Binary, Access, OpenShare.Shared)

        ' A zero-length file sets ErroIdx 22 and is closed without loading any header.
        If LOF(Key_File) = 0 Then '   empty INDEX
            ErroIdx = 22 'empty INDEX
            FileClose(Key_File)
            Exit Sub
        End If

        offset = 1

        Call GetKeyDataMH(Key_File, offset, mh)
        offset = offset + Len(mh)


        ' page_data(0) through page_data(4) are each filled with mh.page_size zero characters;
        ' tree levels index these buffers.
        For counter = 0 To 4
            page_data(counter) = New String(Chr(0), mh.page_size)
        Next counter

        'Reads out the main and indexes header
        NIDX = Asc(mh.indexes)

        For counter = 1 To NIDX
            Call GetKeyDataIH(Key_File, offset, ih)
            offset = offset + Len(ih)
            index_size(counter) = Asc(ih.index_lgth)
            index_offset(counter) = ih.first_page
            ' The entries-per-page limit is 1021 integer-divided by the entry width, so an
            ' index_size of 10 gives 1021 \ 14 = 72.
            MAX_IDXS_PER_PAGE(counter) = 1021 \ (index_size(counter) + 4)
        Next counter

    End Sub

    ''' <summary>
    ''' Writes an index header. With InMemory set, it goes into IdxData as a 1-byte length followed
    ''' by a 4-byte first page offset; otherwise the structure is written at byte offset xKeyOffset
    ''' of the file.
    ''' </summary>
    Private Sub PutKeyDataIH(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As index_header)

        If InMemory = True Then
            Mid$(IdxData, xKeyOffset) = xPData.index_lgth
            Mid$(IdxData, xKeyOffset + 1) = MKL(xPData.first_page)
        Else
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If
    End Sub

    ''' <summary>
    ''' Writes the main header to the file only; with InMemory set nothing is written.
    ''' </summary>
    Private Sub PutKeyDataMH(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As main_header)

        If InMemory = True Then
        Else
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If
    End Sub

    ''' <summary>
    ''' Writes a page string at byte offset xKeyOffset, into IdxData when InMemory is set and into
    ''' the file otherwise. Mid$ cannot grow IdxData, so in-memory bytes past its end are dropped.
    ''' </summary>
    Private Sub PutKeyData(ByRef xKeyFile As Integer, ByRef xKeyOffset As Integer, ByRef xPData As String)

        If InMemory = True Then
            Mid$(IdxData, xKeyOffset) = xPData
        Else
            FilePut(xKeyFile, xPData, xKeyOffset)
        End If
    End Sub


    ''' <summary>
    ''' Rereads page Pcounter and deletes its entry at node_pointer(Pcounter). An emptied page then
    ''' has its own entry removed from the parent by recursion, and a removed first entry sends the
    ''' new first key to substitute_key for the parent level.
    ''' </summary>
    Private Sub remove_key(ByRef idx As Integer, ByRef Pcounter As Integer)
        Dim x, k1 As Integer, a As String

        ' Recursion past the root arrives here with Pcounter -1 and reports ErroIdx 16.
        If Pcounter < 0 Then
            ErroIdx = 16 '
            Exit Sub
        End If

        ' x is the byte position of the entry to delete and k1 that of the entry after it;
        ' index_size 10 and node_pointer 2 give x = 14 * 2 + 4 = 32 and k1 = 46.
        x = (index_size(idx) + 4) * node_pointer(Pcounter) + 4
        k1 = x + index_size(idx) + 4

        GetKeyData(Key_File, KeyOffsets(Pcounter), Pcounter)
        ' Shifting left by one entry leaves the last entry-width of bytes unchanged, and only the
        ' decremented count marks them unused.
        Mid$(page_data(Pcounter), x) = Mid(page_data(Pcounter), k1)
        node_records(Pcounter) = CVI(Mid(page_data(Pcounter), 2, 2)) - 1
        Mid$(page_data(Pcounter), 2, 2) = MKI(CShort(node_records(Pcounter)))

        PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))

        If node_records(Pcounter) = 0 Then
            remove_key(idx, Pcounter - 1)
        Else
            If node_pointer(Pcounter) = 0 Then
                a = Mid(page_data(Pcounter), 4, index_size(idx))
                substitute_key(idx, Pcounter - 1, a)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes a record's key in index Key. The old key with RecNo must be found exactly, otherwise
    ''' ErroIdx is 6; then the entry at bottom_node is removed and the new key is inserted with the
    ''' same record number.
    ''' </summary>
    Private Sub replace_key(ByRef Key As Integer, ByRef RecNo As Integer, ByRef oldkey As String, ByRef NewKey As String)
        ErroIdx = 0

        Dim nreg1 As Integer
        nreg1 = search_exact_key(Key, oldkey, RecNo)

        If RecNo <> nreg1 Then
            ErroIdx = 6
        Else
            remove_key(Key, bottom_node)
            ' ErroIdx 16 comes from remove_key recursing past the root, and is cleared so the
            ' insert still runs.
            If ErroIdx = 16 Then ErroIdx = 0
            ins_key(Key, NewKey, RecNo)
        End If
    End Sub

    ''' <summary>
    ''' Stores a freed record number NNreg in the deleted-record chain starting at
    ''' mh.del_page_offset, whose count is mh.del_nreg_counter. Each chain page holds 255 four-byte
    ''' numbers in bytes 1 to 1020 and a link to the next page in bytes 1021 to 1024. page_data(0)
    ''' is the work buffer, replacing whatever page it held.
    ''' </summary>
    Private Sub save_deleted_key(ByRef NNreg As Integer)
        Dim xptr, k As Integer
        Dim newpage As Integer
        Dim L As Integer
        Dim xlastdata As Integer
        Dim xpack_index As Boolean
        Dim Last_Pointer As Integer

        GetKeyDataMH(Key_File, 1, mh)
        L = 255
        ' xlastdata is the 1-based chain page holding the next free slot; a counter of 300 gives
        ' 300 \ 255 + 1 = 2, with slot 300 Mod 255 = 45.
        xlastdata = (mh.del_nreg_counter \ L) + 1
        newpage = mh.del_page_offset
        ' The first number resets the buffer and reuses an existing chain page or allocates one.
        If mh.del_nreg_counter = 0 Then
            page_data(0) = New String(Chr(0), Len(page_data(0)))
            If mh.del_page_offset = 0 Then
                mh.del_page_offset = get_next_available_page(Key_File)
            End If

            Mid$(page_data(0), 1, 4) = MKL(NNreg)

            mh.del_nreg_counter = 1
            newpage = mh.del_page_offset

        Else
            ' Follows xlastdata - 1 links from the first chain page to reach the current one.
            For xptr = 1 To xlastdata - 1
                GetKeyData(Key_File, newpage, 0)
                newpage = CVL(Mid(page_data(0), (L * 4) + 1, 4))
            Next xptr

            GetKeyData(Key_File, newpage, 0)
            k = mh.del_nreg_counter Mod L

            Mid$(page_data(0), (k * 4) + 1, 4) = MKL(NNreg)
            mh.del_nreg_counter = mh.del_nreg_counter + 1

            ' Filling slot 254 fills the page, so the next page is allocated and linked now and
            ' written zeroed after this one. For example, a counter of 254 gives k 254, the
            ' counter becomes 255, and the next call lands on page 2, slot 0.
            If k = (L - 1) Then
                Last_Pointer = get_next_available_page(Key_File)
                Mid$(page_data(0), (L * 4) + 1, 4) = MKL(Last_Pointer)

                xpack_index = True
            End If
        End If

        ' The header with the updated counter is written before the data page.
        PutKeyDataMH(Key_File, 1, mh)
        PutKeyData(Key_File, newpage, page_data(0))

        If xpack_index = True Then
            page_data(0) = New String(Chr(0), Len(page_data(0)))
            PutKeyData(Key_File, Last_Pointer, page_data(0))
        End If
    End Sub

    ''' <summary>
    ''' Looks for the entry whose key is dato and whose record number is RecNo, returning RecNo on
    ''' success. Starting from search_key's result, each get_next result is checked while the key
    ''' still equals dato. Equal keys are stored in ascending record number order, so a record
    ''' number above RecNo ends the scan with ErroIdx 12 and get_previous's result.
    ''' </summary>
    Private Function search_exact_key(ByRef Key As Integer, ByRef dato As String, ByRef RecNo As Long) As Integer
        Dim temp As Integer
        Dim PageCounter, RecordNumber As Integer
        Dim flag As Boolean

        ErroIdx = 0

        temp = search_key(Key, dato)

        If ErroIdx Then search_exact_key = temp : Exit Function
        If RecNo = temp Then search_exact_key = temp : Exit Function
        If temp = RecNo Then flag = True

        If flag = False Then

            PageCounter = bottom_node

            Do
                temp = get_next()

                ' dato must already be padded to KEY_SIZE characters, because it is compared with
                ' a fixed-width slice of the page at node_pointer(PageCounter).
                If Mid(page_data(PageCounter), 4 + (node_pointer(PageCounter) * (KEY_SIZE + 4)), KEY_SIZE) <> dato Then
                    ErroIdx = 12 'kret = NEXT_INDEX_KEY_NO_MATCH
                    search_exact_key = get_previous()
                    Exit Function
                ElseIf temp = RecNo Then
                    flag = True
                    Exit Do
                ElseIf ErroIdx = 15 Then
                    search_exact_key = temp
                    Exit Function
                ElseIf temp > RecNo Then
                    ErroIdx = 12 'kret = NEXT_INDEX_KEY_NO_MATCH
                    search_exact_key = get_previous()
                    Exit Function
                End If
            Loop
        End If

        RecordNumber = RecNo

        If flag = True Then search_exact_key = RecordNumber
    End Function
End Class

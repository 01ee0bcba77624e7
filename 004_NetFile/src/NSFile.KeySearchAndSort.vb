' Locates keys in a B-tree index file, sorts the record list, replaces index keys and sets up edit
' modes for NSFile. Index pages are read level by level into page_data: byte 1 is 0 for a leaf,
' bytes 2-3 hold the entry count, and entries made of a key plus a 4-byte pointer start at
' position 4. The search functions descend from index_offset to a leaf. On the way they leave the
' visited page offsets in KeyOffsets, each level's count and chosen entry in node_records and
' node_pointer, and the leaf level in bottom_node. substitute_key rewrites along that shared path,
' search_next_after and search_previous_before call get_next or get_previous right after a search,
' and ErroIdx carries each outcome code back. Sort builds or reuses the Nregs list of record
' numbers, orders it by one or more fields and repositions at the first record.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Imports Microsoft.VisualBasic.Compatibility

Partial Public Class NSFile

    ''' <summary>
    ''' Binary-searches one internal page already loaded in page_data(Pcounter) and returns the
    ''' 4-byte child page offset stored after the chosen entry's key. Entries are Data_Key_Lgth
    ''' bytes long with the key first, so entry n's key begins at 4 + Data_Key_Lgth * n. The chosen
    ''' entry is one whose key equals dato when a midpoint hits it, otherwise the last entry with a
    ''' key below dato, or entry 0 when dato is below every key.
    ''' </summary>
    Private Function search_findpath(ByRef Pcounter As Integer, ByRef dato As String, ByRef Data_Key_Lgth As Integer) As Integer

        Dim goes_down As Integer
        Dim targetrecord As Integer
        Dim low_record As Integer
        Dim high_record As Integer
        Dim middlerecord As Integer
        Dim data_next_record As Integer

        'searches the btree for the existence of the key
        ' This function used to locate the page containing the record or the page containing the

        goes_down = CVI(Mid(page_data(Pcounter), 2, 2))     'Page's record counter
        ' An empty root page sets ErroIdx 16 and leaves with the function's default result of 0.
        If goes_down = 0 And Pcounter = 0 Then
            ErroIdx = 16
            Exit Function
        End If
        low_record = 0
        high_record = goes_down - 1

        Do While (True)
            ' The midpoint is rounded down, e.g. low 2 and high 4 give 3.
            middlerecord = (high_record - low_record) \ 2 + low_record

            ' A midpoint equal to dato ends the search at once, after stepping back over equal
            ' keys to the first one on this page; running past entry 0 takes entry 0.
            If dato = Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * middlerecord), KEY_SIZE) Then

                'Scan back to the first of the duplicate keys

                Do While (True)
                    middlerecord = middlerecord - 1
                    If middlerecord < 0 Then
                        targetrecord = 0
                        Exit Do
                    ElseIf dato <> (Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * middlerecord), KEY_SIZE)) Then
                        targetrecord = middlerecord + 1
                        Exit Do

                    End If

                Loop

                Exit Do
            End If

            ' Bounds move to the midpoint itself rather than one past it, so only the gap check
            ' below stops the loop; a moved low always sits on a key below dato and a moved high
            ' on a key above it.
            If (dato < Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * middlerecord), KEY_SIZE)) Then
                high_record = middlerecord
            Else
                low_record = middlerecord
            End If

            ' With the bounds adjacent, or equal on a one-entry page, high is taken when dato is
            ' at or above its key, otherwise low. E.g. with five entries: midpoint 2 and dato
            ' above it give low 2; midpoint 3 and dato below it give high 3; the gap is 1 and dato
            ' is below key 3, so entry 2 is taken.
            If (high_record - low_record) <= 1 Then
                If (dato >= Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * high_record), KEY_SIZE)) Then
                    targetrecord = high_record
                ElseIf (dato > Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * low_record), KEY_SIZE)) Then
                    targetrecord = low_record
                Else
                    targetrecord = low_record
                End If
                Exit Do
            End If

        Loop

        ' The 4 bytes after the chosen key, decoded with CVL, are the offset of the page the
        ' caller reads next.
        data_next_record = CVL(Mid(page_data(Pcounter), 4 + (Data_Key_Lgth * targetrecord) + KEY_SIZE, 4))

        search_findpath = data_next_record
        ' The count and chosen index kept for this level let later steps check ancestors for
        ' remaining entries and let substitute_key find the entry to rewrite.
        node_records(Pcounter) = CVI(Mid(page_data(Pcounter), 2, 2))
        node_pointer(Pcounter) = targetrecord
        Return search_findpath

    End Function

    ''' <summary>
    ''' Walks from the root page of index Key down to a leaf and returns the 4-byte value stored
    ''' after the matched leaf key. On the leaf, ordering compares KEY_SIZE characters but equality
    ''' compares only Len(dato), so a shorter dato matches as a key prefix. ErroIdx ends as 0 for a
    ''' match, 12 when positioned on a lower key, 13 when dato is below the first key, 15 when it is
    ''' above every key in the index, or 16 for an empty page.
    ''' </summary>
    Private Function search_generic(ByRef Key As Integer, ByRef dato As String) As Integer

        Dim goes_down As Integer
        Dim targetrecord As Integer
        Dim low_record As Integer
        Dim high_record As Integer
        Dim lastrecord As Integer
        Dim middlerecord As Integer
        Dim PageCount As Integer
        Dim lp_offset As Integer                    'leaf page address
        Dim NewCount As Integer
        Dim Record_OFS As Integer
        Dim EQ As String
        Dim goes_down2 As Integer
        Dim found_record As Integer

        'searches the btree for the existence of the key
        lp_offset = index_offset(Key)          'this is position of the root page
        Record_OFS = index_size(Key) + 4       'Record Length
        ' KEY_SIZE is shared with search_findpath, so it has to be set before the descent starts.
        KEY_SIZE = index_size(Key)

        PageCount = 0
        Do While (True)                          'for key levels more than 1
            GetKeyData(Key_File, lp_offset, PageCount)
            KeyOffsets(PageCount) = lp_offset
            ' page_data(PageCount) is the vector where the page is read
            ' lp_offset is the offset of the page within the file
            If Asc(page_data(PageCount)) = 0 Then
                goes_down = CVI(Mid(page_data(PageCount), 2, 2))
                If goes_down = 0 Then
                    ErroIdx = 16
                    Exit Do
                End If
                low_record = 0
                high_record = goes_down - 1 ' upper bound-limit of the number of records in the page-of index

                Do While (True)

                    ' dato above the midpoint key moves low up, otherwise high comes down, so high
                    ' settles on the first key at or above dato. E.g. keys A, B, C, D with dato B:
                    ' midpoint 1, B is not above B, high becomes 1, the gap is 1 and entry 1
                    ' matches.
                    targetrecord = CInt((high_record - low_record) \ 2 + low_record)

                    If dato > Mid(page_data(PageCount), 4 + (Record_OFS * targetrecord), KEY_SIZE) Then

                        low_record = targetrecord

                    Else

                        high_record = targetrecord

                    End If

                    If (high_record - low_record) <= 1 Then

                        If dato = Mid(page_data(PageCount), 4 + (Record_OFS * low_record), Len(dato)) Then

                            ErroIdx = 0
                            found_record = low_record
                            Exit Do

                        ElseIf dato = Mid(page_data(PageCount), 4 + (Record_OFS * high_record), Len(dato)) Then

                            ErroIdx = 0
                            found_record = high_record
                            Exit Do

                        ElseIf dato > Mid(page_data(PageCount), 4 + (Record_OFS * high_record), Len(dato)) Then

                            ErroIdx = 12
                            found_record = high_record

                            ' On the page's last entry the match may still begin the next leaf.
                            ' The levels above are checked for one whose chosen entry is not its
                            ' last; finding none means dato is above every key, so ErroIdx becomes
                            ' 15.
                            If found_record = goes_down - 1 Then

                                Dim this_records_pointer As Boolean

                                For NewCount = PageCount - 1 To 0 Step -1

                                    If node_records(NewCount) <> (node_pointer(NewCount) + 1) Then

                                        this_records_pointer = True
                                        Exit For

                                    End If

                                Next NewCount

                                If this_records_pointer = False Then

                                    ErroIdx = 15

                                Else

                                    ' The leaf offset, entry index and the whole path of entry
                                    ' pointers and page offsets are saved so they can be put back
                                    ' if the following entry does not match.
                                    lastrecord = lp_offset
                                    middlerecord = found_record
                                    bottom_node = PageCount
                                    node_records(PageCount) = CVI(Mid(page_data(PageCount), 2, 2))
                                    node_pointer(PageCount) = found_record
                                    Dim currentPtr(PageCount) As Integer
                                    Dim currentOffset(PageCount) As Integer

                                    For NewCount = 0 To PageCount

                                        currentPtr(NewCount) = node_pointer(NewCount)

                                        currentOffset(NewCount) = KeyOffsets(NewCount)

                                    Next NewCount

                                    goes_down2 = get_next() 'the record next to the current record is fetched and assigned to goes_down2

                                    ' When the first entry of the page now held at this level
                                    ' matches dato, that entry 0 becomes the result with ErroIdx
                                    ' 0.
                                    If dato = Mid(page_data(PageCount), 4, Len(dato)) Then
                                        found_record = 0
                                        ErroIdx = 0
                                    Else

                                        ' Otherwise the original leaf is read back and the saved
                                        ' path restored, leaving the result on the last entry with
                                        ' ErroIdx 12.
                                        GetKeyData(Key_File, lastrecord, PageCount)

                                        found_record = middlerecord

                                        For NewCount = 0 To PageCount

                                            node_pointer(NewCount) = currentPtr(NewCount)

                                            KeyOffsets(NewCount) = currentOffset(NewCount)

                                        Next NewCount

                                        ErroIdx = 12

                                    End If

                                End If
                            End If

                            Exit Do

                        ElseIf dato > Mid(page_data(PageCount), 4 + (Record_OFS * low_record), Len(dato)) Then

                            ' dato falls between the two adjacent keys, so the lower one is used.
                            ErroIdx = 12
                            found_record = low_record
                            Exit Do

                        ElseIf dato < Mid(page_data(PageCount), 4 + (Record_OFS * low_record), Len(dato)) Then

                            ' dato below the low key can only happen with low still at entry 0.
                            ErroIdx = 13
                            found_record = low_record
                            Exit Do

                        End If
                    End If

                Loop

                Exit Do
            End If

            ' An internal page yields the next level's page offset; the loop ends only through the
            ' leaf branch or an empty page.
            lp_offset = search_findpath(PageCount, dato, Record_OFS)
            PageCount = PageCount + 1
        Loop

        ' The 4 bytes after the chosen leaf key are returned through CVL, and bottom_node plus
        ' this level's count and pointer mark the leaf position.
        EQ = Mid(page_data(PageCount), 4 + (Record_OFS * found_record) + KEY_SIZE, 4)
        search_generic = CVL(EQ) ' gives the next record location

        bottom_node = PageCount
        node_records(PageCount) = CVI(Mid(page_data(PageCount), 2, 2))
        node_pointer(PageCount) = found_record
        Return search_generic
    End Function

    ''' <summary>
    ''' Finds dato in index Key like search_generic, but compares full KEY_SIZE keys and does not
    ''' step into the next leaf. Ptr starts at -1 so the first pass reads the root from
    ''' KeyOffsets(0), and each internal page supplies the offset for the following pass. On a leaf,
    ''' a dato of exactly KEY_SIZE characters is first looked for as raw text with InStr.
    ''' </summary>
    Private Function search_key(ByRef Key As Integer, ByRef dato As String) As Integer

        Dim Ptr As Integer
        Dim targetrecord As Integer
        Dim goes_down As Integer
        Dim low_record As Integer
        Dim high_record As Integer
        Dim KS As Integer
        Dim TT As Integer
        Dim Tmp As String
        Dim GC As Integer

        ' Key contains the value of the index whose location is to be determined

        KS = index_size(Key) + 4

        KEY_SIZE = index_size(Key)

        Ptr = -1
        KeyOffsets(0) = index_offset(Key)
        'index keyoffset is the root page
        Do

            Ptr = Ptr + 1
            GetKeyData(Key_File, KeyOffsets(Ptr), Ptr)
            If Asc(page_data(Ptr)) = 0 Then
                If Len(dato) = KEY_SIZE Then
                    'Match Pattern If Key Length is Equal to size of Key

                    Tmp = dato

                    GC = InStr(page_data(Ptr), Tmp)

                    If GC = 0 Then
                        'if instr function does not find any substring
                        ErroIdx = 12
                    Else
                        ' A hit counts only if it starts on a key field: with KEY_SIZE 6 and
                        ' 10-byte entries, GC 24 gives (24 - 4) / 10 = 2 exactly, entry 2, and
                        ' leaves the outer loop with ErroIdx unchanged. GC 27 gives 2.3, landing
                        ' in count or pointer bytes, and falls through to the binary search.
                        goes_down = (GC - 4) \ (KEY_SIZE + 4)
                        'Using the location of the matching key search result, get the corresponding index pointer

                        If goes_down = (GC - 4) / (KEY_SIZE + 4) Then
                            'if the divison is exact then key is present in current record
                            Exit Do
                        End If
                    End If
                End If
                ''' search the page for Key value
                TT = CVI(Mid(page_data(Ptr), 2, 2)) 'Extract no. of records on the page in temporary variable
                ' An empty leaf sets ErroIdx 16 and stops the descent.
                If TT = 0 Then
                    'page counter value=0
                    ErroIdx = 16
                    Exit Do
                End If

                low_record = 0
                high_record = TT - 1

                Do

                    targetrecord = CInt((high_record - low_record) \ 2 + low_record)

                    ' dato at or below the midpoint moves high, so high settles on the first key
                    ' not below dato.
                    If (dato <= Mid(page_data(Ptr), 4 + (KS * targetrecord), KEY_SIZE)) Then
                        high_record = targetrecord
                    Else
                        low_record = targetrecord
                    End If

                    If (high_record - low_record) <= 1 Then

                        If dato = Mid(page_data(Ptr), 4 + (KS * low_record), KEY_SIZE) Then
                            ErroIdx = 0
                            goes_down = low_record
                            Exit Do
                        ElseIf dato = Mid(page_data(Ptr), 4 + (KS * high_record), KEY_SIZE) Then
                            ErroIdx = 0
                            goes_down = high_record
                            Exit Do
                        ElseIf dato > Mid(page_data(Ptr), 4 + (KS * high_record), KEY_SIZE) Then
                            ErroIdx = 12
                            goes_down = high_record
                            ' This leaf's count and pointer are stored first so the ancestor check
                            ' includes it. The current level always has its pointer on its last
                            ' entry, so only the levels above can set the flag.
                            node_records(Ptr) = CVI(Mid(page_data(Ptr), 2, 2)) 'the no. of records on a page
                            node_pointer(Ptr) = goes_down

                            If goes_down = TT - 1 Then

                                Dim this_records_pointer As Boolean

                                For GC = Ptr To 0 Step -1

                                    If node_records(GC) <> (node_pointer(GC) + 1) Then

                                        this_records_pointer = True
                                        Exit For

                                    End If

                                Next GC

                                ' No level with entries after its pointer means dato is above
                                ' every key in the index.
                                If this_records_pointer = False Then

                                    ErroIdx = 15

                                End If

                            End If
                            Exit Do
                        ElseIf dato > Mid(page_data(Ptr), 4 + (KS * low_record), KEY_SIZE) Then
                            ErroIdx = 12
                            goes_down = low_record
                            Exit Do
                        ElseIf dato < Mid(page_data(Ptr), 4 + (KS * low_record), KEY_SIZE) Then

                            ErroIdx = 13
                            goes_down = low_record
                            Exit Do
                        End If
                    End If

                Loop

                Exit Do
            End If

            ' Internal page: the child offset goes into the next KeyOffsets slot. The loop repeats
            ' while ErroIdx is zero, since Option Strict Off turns the integer into a Boolean, so
            ' any nonzero code from search_findpath ends the descent.
            KeyOffsets(Ptr + 1) = search_findpath(Ptr, dato, KS)

        Loop Until ErroIdx

        ' The pointer after the chosen leaf key is returned, and the leaf position is recorded as
        ' in search_generic.
        Tmp = Mid(page_data(Ptr), 4 + (KS * goes_down) + KEY_SIZE, 4)
        search_key = CVL(Tmp)
        'gives the next record pointer from current pointer-leaf page has the data pointer
        bottom_node = Ptr
        node_records(Ptr) = CVI(Mid(page_data(Ptr), 2, 2))
        node_pointer(Ptr) = goes_down
        Return search_key

    End Function

    ''' <summary>
    ''' Looks up dato with search_exact_key for RecNo, and a clean match whose result is beyond
    ''' RecNo is returned as it is. Any other outcome, failures included, clears ErroIdx and returns
    ''' get_next instead.
    ''' </summary>
    Private Function search_next_after(ByRef Key As Integer, ByRef dato As String, ByRef RecNo As Integer) As Integer

        search_next_after = search_exact_key(Key, dato, RecNo)

        'Gets the first match that is "equal to" the key. Then calls get_next
        If (ErroIdx = 0) And (search_next_after > RecNo) Then
            Return search_next_after
        Else
            ErroIdx = 0
            search_next_after = get_next()
            Return search_next_after
        End If
    End Function

    ''' <summary>
    ''' On a match the result is replaced by get_previous. A failed lookup keeps the search's own
    ''' result, with ErroIdx 16 kept and every other code cleared to 0.
    ''' </summary>
    Private Function search_previous_before(ByRef Key As Integer, ByRef dato As String, ByRef RecNo As Integer) As Integer

        'Gets the first match that is "equal to" the key. Then calls get_previous
        search_previous_before = search_exact_key(Key, dato, RecNo)

        If ErroIdx = 0 Then   'uses get previous function to check if a prvious record exists
            search_previous_before = get_previous()
        Else
            If ErroIdx = 16 Then
            Else
                ErroIdx = 0
            End If
        End If

    End Function

    ''' <summary>
    ''' Reorders the record numbers in Nregs by one field or by several joined with +, ascending
    ''' unless the text ends in DESC, then moves to the first record. Nregs(0) is unused and slots 1
    ''' to n hold record numbers. NQSort.XRegs holds zero-based positions into those slots, and its
    ''' order after ManualQSSA or ManualQSDA is read back as the new order.
    ''' </summary>
    <System.Obsolete>
    Public Sub Sort(ByRef SortFields As String)

        Dim CF As Integer           'Current Field
        Dim FA() As Integer
        Dim ISMANY As Boolean
        Dim MANY As Boolean
        Dim ASORT() As String
        Dim X As Integer
        Dim RC As Integer
        Dim DSC As Boolean
        Dim ISDSC As Boolean
        Dim Y As Integer
        Dim COUNT2 As Integer
        Dim zeroBase As Integer
        Dim VarType As String
        Dim adoubles() As Double

        Dim byteArrayLength As Integer

        ' SortFields is ByRef, so stripping the DESC suffix also changes the caller's string; the
        ' check ignores case.
        If UCase(Right$(SortFields, 4)) = "DESC" Then
            ISDSC = True
            SortFields = Trim(Left$(SortFields, Len(SortFields) - 4))
        End If

        ' Without an active filter, every record is listed first. Records are REGLEN bytes long
        ' and numbered from 1, and record RC starts at byte (RC - 1) * REGLEN + 1, e.g. 201 for RC
        ' 3 with REGLEN 100. Records whose first 7 characters read ANULADO are left out.
        If Not m_FilterOn Then
            VarType = Space(7)
            zeroBase = CInt(LOF(FI)) \ REGLEN
            ReDim Nregs(zeroBase)
            For RC = 1 To zeroBase
                byteArrayLength = (RC - 1) * REGLEN + 1
                FileGet(FI, VarType, byteArrayLength)

                If VarType <> "ANULADO" Then
                    COUNT2 = COUNT2 + 1
                    Nregs(COUNT2) = RC
                End If
            Next RC

            ReDim Preserve Nregs(0 To COUNT2)
            m_FilterOn = True 'Added to Support Chaining of Sort Method
        End If

        Dim Str() As String
        ' A list holding only slot 0 ends the sort before any arrays are sized.
        If UBound(Nregs) < 1 Then Return
        ReDim NQSort.XRegs(UBound(Nregs) - 1)

        Dim TNregs() As Long

        ReDim TNregs(UBound(Nregs))

        ' With + present, fields are looked up by name in order and DSC stays False, so a
        ' multi-field sort is always a text sort.
        MANY = (InStr(SortFields, "+") <> 0)
        If MANY Then ISMANY = True

        If ISMANY Then
            Str = Split(SortFields, "+")
            ReDim FA(UBound(Str))
            For X = 0 To UBound(Str)

                FA(X) = GetFieldNo(Str(X))

            Next X
        Else
            CF = GetFieldNo(SortFields)

            ' A single field is sorted as a number when D(CF) is 1, 2, 3, 4, 6, 7 or 80 to 85; any
            ' other code sorts it as text.
            Select Case D(CF)
                Case 1, 2, 3, 4, 6, 7, 80 To 85
                    DSC = True
                Case Else
                    DSC = False
            End Select
        End If

        'Sort on text values
        If Not DSC Then

            ReDim ASORT(UBound(Nregs) - 1)

            If ISMANY Then
                For Y = 0 To UBound(Nregs) - 1
                    For X = 0 To UBound(FA)
                        ' Field texts are appended with no separator, so ordering follows the
                        ' combined string.
                        ASORT(Y) = ASORT(Y) & GetField(Nregs(Y + 1), FA(X), False)
                    Next X
                    ' XRegs starts as the identity order 0, 1, 2 and so on.
                    NQSort.XRegs(Y) = Y
                Next Y
            Else
                For Y = 0 To UBound(Nregs) - 1
                    ASORT(Y) = GetField(Nregs(Y + 1), CF, False)
                    NQSort.XRegs(Y) = Y
                Next Y
            End If
            NQSort.varWords = ASORT
            NQSort.ManualQSSA()

        Else
            ReDim adoubles(UBound(Nregs) - 1)

            ' Each numeric code is read by the matching getter and widened to Double, so a single
            ' numeric sort serves every type.
            Select Case D(CF)

                Case 1
                    For Y = 0 To UBound(Nregs) - 1
                        adoubles(Y) = GetShort(Nregs(Y + 1), CF)
                        NQSort.XRegs(Y) = Y

                    Next Y

                Case 2, 6
                    For Y = 0 To UBound(Nregs) - 1
                        adoubles(Y) = GetSingle(Nregs(Y + 1), CF)
                        NQSort.XRegs(Y) = Y

                    Next Y

                Case 4

                    For Y = 0 To UBound(Nregs) - 1
                        adoubles(Y) = GetInteger(Nregs(Y + 1), CF)
                        NQSort.XRegs(Y) = Y

                    Next Y

                Case 3, 7, 80 To 85

                    For Y = 0 To UBound(Nregs) - 1
                        adoubles(Y) = GetDouble(Nregs(Y + 1), CF)
                        NQSort.XRegs(Y) = Y

                    Next Y
                Case Else
            End Select
            NQSort.varDoubles = adoubles
            NQSort.ManualQSDA()

        End If

        ' Nregs is copied first because its slots are overwritten while the permutation still
        ' indexes the old order. E.g. Nregs {_,5,9,12} with XRegs {2,0,1} becomes {_,12,5,9}
        ' ascending, or {_,9,5,12} when DESC fills from the top down.
        TNregs = CType(VB6.CopyArray(Nregs), Long())
        If ISDSC Then
            Y = UBound(Nregs)
            For X = 0 To UBound(Nregs) - 1
                Nregs(Y) = TNregs(NQSort.XRegs(X) + 1)
                Y = Y - 1
            Next X
        Else
            For X = 0 To UBound(Nregs) - 1
                Nregs(X + 1) = TNregs(NQSort.XRegs(X) + 1)
            Next X
        End If

        MoveFirst()

    End Sub
    ''' <summary>
    ''' Overwrites the key of the entry node_pointer marks at level Pcounter, reading and rewriting
    ''' that page at KeyOffsets(Pcounter). The key starts at (index_size + 4) * pointer + 4, e.g. 24
    ''' for 6-byte keys and entry 2. When that entry is first on its page, the same key is written
    ''' one level up, repeating until a pointer is not 0 or level -1 is reached.
    ''' </summary>
    Private Sub substitute_key(ByRef idx As Integer, ByRef Pcounter As Integer, ByRef NewKey As String)

        Dim Ptr As Integer

        If Pcounter < 0 Then Exit Sub
        Ptr = (index_size(idx) + 4) * node_pointer(Pcounter) + 4
        'record lenth + 4 multiplied with the no of entries per page

        GetKeyData(Key_File, KeyOffsets(Pcounter), Pcounter)
        Mid(page_data(Pcounter), Ptr, index_size(idx)) = NewKey
        'replaces index entry by new key value
        PutKeyData(Key_File, KeyOffsets(Pcounter), page_data(Pcounter))
        'writes updated page to btree file

        If node_pointer(Pcounter) = 0 Then

            substitute_key(idx, Pcounter - 1, NewKey)

        End If

    End Sub

    Public Sub AddNew()

        ' ReDim without Preserve gives M_Fields TP + 1 empty slots, dropping values left from an
        ' earlier edit.
        M_EditMode = [Global].MEditMode.adEditAdd

        ReDim M_Fields(TP)

    End Sub

    Public Sub Edit()

        ' Both the field values and the per-field M_FieldEdited array are reset to TP + 1 empty
        ' slots.
        M_EditMode = [Global].MEditMode.adEditInProgress

        ReDim M_Fields(TP)
        ReDim M_FieldEdited(TP)

    End Sub

    ''' <summary>
    ''' Returns the encoding a StreamReader detects from the file's byte order mark, falling back to
    ''' Encoding.Default. One character is read first because CurrentEncoding reflects detection
    ''' only after a read; an empty file skips the read and keeps the default.
    ''' </summary>
    Private Shared Function GetEncoding(ByVal filename As String) As Encoding

        Dim reader As New StreamReader(filename, Encoding.Default, True)
        If Not (reader.Peek() < 0) Then reader.Read()
        GetEncoding = reader.CurrentEncoding
        reader.Close()

    End Function

End Class

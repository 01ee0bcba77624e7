Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.Strings

Partial Public Class NSFile

    '***************************************************************************
    '*                                                                         *
    '*  Performs Condition Evaluation to see if current record matches cond.   *
    '*  The condition string should be in the original form into new function  *
    '*  Added FilterOrProcess function                                         *
    '*  Moved from /NSQueryFuncs.bas                            24/08/1999     *
    '*                                                                         *
    '***************************************************************************
    Private Function FilterOrProcess(ByRef Parametros As String, ByRef NNregs As System.Collections.ArrayList, ByVal Resto As String) As System.Collections.ArrayList
        ' Find out if Index is concerned
        ' Look for each record or Use index
        Dim Where As String = ""
        Dim e As Integer
        Dim F As Integer
        Dim BADREC As String
        Dim ISPROGRESS As Boolean
        Dim COUPER As Integer
        Dim ISFORWARD As Boolean
        Dim REG As Integer
        Dim i As Integer, j As Integer
        Dim Fld As Integer
        Dim MATCH As Boolean, [SINGLE] As Boolean, KEYMATCH As Boolean
        Dim CONDVALUE As String
        Dim IdxArray() As FilterData
        Dim Filters() As String
        Dim FilteredCriteria As String
        Dim EXACTFOUND As Boolean
        Dim HasJoker As Boolean = False

        ' A parameter starting with a backslash is backup mode. Character 2 becomes the index in
        ' slot 0 of m_IsPrimaryIndex, the value starts at character 4, and the test is the
        ' compound key walk, which splits the value over the key's parts.
        If Left(Parametros, 1) <> "\" Then
            FilterGetCondition(Parametros, e, F, Where)
        Else
            ' Backup Mode (not completelly coded)
            '********* BACKUP MODE ******************
            F = 8
            e = 0
            Where = Space(Len(Mid(Parametros, 4)))
            Where = Mid(Parametros, 4)
            ISFORWARD = True
            m_IsPrimaryIndex(0) = Mid(Parametros, 2, 1)
            EXACTFOUND = True
            '********* END OF BACKUPMODE ******************
        End If

        ' We need to be sure that the file is not
        ' Still locked. So, I'll leave it closed..
        ' Then I'll reOpen and get the Rec pointer
        ' Updated 29-08-1999. _______________________________
        Try
            ' This is a probe of the open handle. If LOF fails, FI is closed and the .NSd data
            ' file of this table is reopened in shared binary mode.
            BADREC = Trim(LOF(FI))
        Catch ex As Exception
            FileClose(FI)
            FileOpen(finum, Direc & m_TableName & ".NSd", OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)
        End Try
        '___________________________________________

        ' This will avoid the first n seconds of action
        ' It will be more constant with other works
        If LOF(FI) / REGLEN > 2000 Then
            ISPROGRESS = True
            COUPER = CInt(LOF(FI) / REGLEN * 0.01)
        End If

        ' Modified 25/10/1999
        If e > 0 AndAlso m_IsPrimaryIndex(e) <> 0 Then EXACTFOUND = True
        If EXACTFOUND Then
            Select Case F
                Case 1 ' Equallity E\DataFile\KeyValue\
                    ' This index is virtual may not necessarily
                    ' Point to a field in the ContainerFile
                    ' It can be a value stored in the DataFile
                    ' Engine if this file is secondary Index
                    ' It is a concatenation of TBID, Fieldname
                    ' And fieldvalue as the key
                    ' or the recno to the ContainerFile
                    ' In the case of a single field search
                    ' This will reduce the opening of the Moving
                    ' Files (DataFile) and Position it directly
                    ' on the 1st record which matches the key
                    text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & Where
                    ' This search will return the recno of the
                    ' ContainerFile For >= match
                    Fabsp()
                    ' Result codes 0, 15 and 16 are kept. Any other code is reset to 0 so the walk
                    ' still starts from NREG. The walk ends only when a later "N\" step sets Erro
                    ' to non-zero.
                    Select Case Erro
                        Case 0, 15, 16
                        Case Else
                            Erro = 0
                    End Select
                    ' Loop upto last Record
                    ' This is a sub File (search routine n a DataFile of a Table)
                    ' Expected to return more than one record.
                    ' Modified 26/01/2000
                    Do While Erro = 0
                        ' Get the field value and compare
                        ' It it Fits, Save recno
                        If GetField(NREG, e, True) >= Where Then NNregs.Add(NREG)
                        ' I think this line should be placed inside this sub
                        ' during the processing of each of the secondary queries
                        text = "N\" & FI
                        ' Get the next record
                        Fabsp()
                    Loop
                    ' I Should set this to avoid my own function DoSearchMem
                    ' IT COULD CAUSE PROBLEMS
                    Erro = 0
                Case 2 ' Previous          F\DataFile\KeyValue\
                    ' The seek goes to the key just above Where, then walks backward with "P\" and
                    ' keeps values at or below Where.
                    text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & VariosIdx.UpOne(Where)
                    Fabsp()
                    Select Case Erro
                        Case 0, 13, 16
                        Case Else
                            Erro = 0
                    End Select
                    Do While Erro = 0
                        ' Get the field value and compare
                        ' It it Fits, Save recno
                        If GetField(NREG, e, True) <= Where Then NNregs.Add(NREG)
                        ' I think this line should be placed inside this sub
                        ' during the processing of each of the secondary querys
                        text = "P\" & FI
                        ' Get the next record
                        Fabsp()
                    Loop
                    Erro = 0
                Case 3 ' Complimentar/Compostal No need to be implemented
                    ' It will be resolved during the process
                    ' This option requires more quering in the Disk
                    ' If this record does not verify the condition
                    ' Requires that we reads the other records so to
                    ' To see if for instance exists '~cd'
                    JustOne = False
                    ' With no further filters, or any OR among them, only the equality on this key
                    ' is resolved here. The rest is left to the later condition processing.
                    If Trim(Resto) = "" Or InStr(Resto, "OR") > 0 Then
                        ' Join this condition with the First Condition
                        ' Problem, I run the search eventhough at the end
                        ' Of the process it does not satisfy the condition.
                        '           ##############################################
                        ' Not considering the Rest of the other filters
                        ' As I write I seems better to consider the index here
                        ' As the filters have been quering (ANDed) already.
                        ' But perhaps consider only those that are not indexes
                        JustOne = True
                        ' This POSSIBLY should be extended to Keep just the smallest
                        ' File in the condition. Because at this point the M_MaxOpts
                        ' Is less than 5 (1 generated, 2 main Files 1,2)
                        ' And the code does not like to take more than 5 Files.
                    Else
                        Filters = Split(Resto, " AND ")
                        IdxArray = GetFilterData(Filters, e)
                        ' Slot 0 of the filter list is overwritten with this condition, so the
                        ' walk below always tests it first.
                        IdxArray(0).Condition = F
                        IdxArray(0).Keyfield = e
                        IdxArray(0).KeyValue = Where
                        IdxArray(0).IndexPos = -1
                        ' Numeric filters cannot be concatenated into a text key, so they fall
                        ' back to the single-key equality walk.
                        If HayNumeric(IdxArray) Then
                            JustOne = True
                        Else
                            ' Write a loop to build the new filter
                            FilteredCriteria = ""
                            ' The seek key is the concatenation of the values of every non-indexed
                            ' filter with condition 1 or 3, in filter order.
                            For REG = 0 To UBound(IdxArray)
                                If IdxArray(REG).IndexPos = -1 Then
                                    If IdxArray(REG).Condition = 3 Or IdxArray(REG).Condition = 1 Then
                                        FilteredCriteria = FilteredCriteria & IdxArray(REG).KeyValue
                                    End If
                                End If
                            Next REG
                            Resto = ""
                            text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & FilteredCriteria
                            Fabsp()
                            ' A seek result of 13 is accepted as a start position. A result of 12
                            ' first steps to the next record.
                            If Erro = 13 Then
                                Erro = 0
                            ElseIf Erro = 12 Then
                                text = "N\" & FI
                                Fabsp()
                            End If
                            Do While Erro = 0
                                MATCH = True
                                ' I can use the filters order already
                                ' Established and it will save time
                                For REG = 0 To UBound(IdxArray)
                                    ' Each case rejects the record when its test holds. Case 1
                                    ' keeps field values at or above KeyValue, case 2 keeps values
                                    ' at or below it, and so on. Case 6 rejects the record when
                                    ' the upper-cased field does not match the pattern.
                                    Select Case IdxArray(REG).Condition
                                        Case 1 ' Less than
                                            If GetField(NREG, IdxArray(REG).Keyfield, True) < IdxArray(REG).KeyValue Then
                                                MATCH = False
                                                Exit For
                                            End If
                                        Case 2 ' Greater than
                                            If GetField(NREG, IdxArray(REG).Keyfield, True) > IdxArray(REG).KeyValue Then
                                                MATCH = False
                                                Exit For
                                            End If
                                        Case 3 ' Inequal
                                            If GetField(NREG, IdxArray(REG).Keyfield, True) <> IdxArray(REG).KeyValue Then
                                                MATCH = False
                                                ' An inequality failure on the first filter, or on
                                                ' the second filter when it has no index, ends the
                                                ' whole walk rather than skipping one record.
                                                If REG = 0 Then Exit Do
                                                If REG = 1 And IdxArray(REG).IndexPos = -1 Then Exit Do
                                                Exit For
                                            End If
                                        Case 4 ' Less or Equal
                                            If GetField(NREG, IdxArray(REG).Keyfield, True) <= IdxArray(REG).KeyValue Then
                                                MATCH = False
                                                Exit For
                                            End If
                                        Case 5 ' Greater or Equal
                                            If GetField(NREG, IdxArray(REG).Keyfield, True) >= IdxArray(REG).KeyValue Then
                                                MATCH = False
                                                Exit For
                                            End If
                                        Case 6 ' Coinciding
                                            If UCase(GetField(NREG, IdxArray(REG).Keyfield, True)) Like IdxArray(REG).KeyValue Then
                                                MATCH = True
                                            Else
                                                MATCH = False
                                                Exit For
                                            End If
                                    End Select
                                Next REG
                                If MATCH Then NNregs.Add(NREG)
                                text = "N\" & FI
                                Fabsp()
                            Loop
                            ' At this point we should have loaded up
                            ' NNReg with only a small number of MATCHING records
                            ' And go to condition processing
                        End If
                    End If
                    ' This collects the consecutive records whose field equals Where and stops at
                    ' the first that differs.
                    If JustOne Then
                        text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & Where
                        Fabsp()
                        Do While Erro = 0
                            If GetField(NREG, e, True) = Where Then
                                NNregs.Add(NREG)
                            Else
                                Exit Do
                            End If
                            text = "N\" & FI
                            Fabsp()
                        Loop
                        ' Erro should be 16 or 13
                        Erro = 0
                    End If
                    ' That`s all. Let the process to take care of it
                Case 4 ' ~ Majorant
                    text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & Where
                    ' This search will return the recno of the
                    ' ContainerFile For >= match
                    Fabsp()
                    ' When Fabsp reports 16 the key is empty, so there is nothing to
                    ' walk and NNregs is returned as it is.
                    If Erro = 16 Then Return NNregs
                    ' Any result other than 15 is reset to 0, so the forward walk runs even when
                    ' the seek was inexact.
                    If Erro <> 15 Then Erro = 0
                    Do While Erro = 0
                        ' Get the field value and compare
                        ' It it Fits, Save recno
                        If GetField(NREG, e, True) > Where Then NNregs.Add(NREG)
                        text = "N\" & FI
                        Fabsp()
                    Loop
                    Erro = 0
                Case 5 ' Minorant
                    text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & Where
                    Fabsp()
                    Select Case Erro
                        Case 0, 13, 16
                        Case Else
                            Erro = 0
                    End Select
                    Do While Erro = 0
                        ' Get the field value and compare
                        ' It it Fits, Save recno
                        If GetField(NREG, e, True) < Where Then NNregs.Add(NREG)
                        ' This walks backward from the seek position, so values strictly below
                        ' Where are collected in descending order.
                        text = "P\" & FI
                        Fabsp()
                    Loop
                    Erro = 0
                Case 6 ' Like
                    ' The question of special characters
                    ' Special characters, starting, middle, ending.. etc
                    Where = Trim(Where)
                    ' A wildcard only at the last position still allows an index prefix search.
                    ' Anywhere else it forces a full scan. "AB*" uses the index, while "A*B" and
                    ' "*AB" scan. Only the first occurrence of each wildcard is tested.
                    If InStr(Where, "*") > 0 And InStr(Where, "*") <> Len(Where) Then HasJoker = True
                    If InStr(Where, "?") > 0 And InStr(Where, "?") <> Len(Where) Then HasJoker = True
                    If Not HasJoker Then
                        text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & VariosIdx.CleanCondition(Where)
                        Fabsp()
                        ' The index walk stops at the first record that does not match the
                        ' pattern, so only the contiguous run after the seek position is
                        ' collected.
                        Do While Erro = 0
                            If GetField(NREG, e, True) Like Where Then
                                NNregs.Add(NREG)
                                text = "N\" & FI
                                Fabsp()
                            Else
                                Exit Do
                            End If
                        Loop
                    Else
                        ' The full scan reads every record by number from 1 and raises no Progress
                        ' events.
                        For REG = 1 To LOF(FI) / REGLEN
                            If GetField(REG, e, True) Like Where Then NNregs.Add(REG)
                        Next
                    End If
                ' Inequality cannot use the index, so every record is scanned even when an index
                ' exists.
                Case 7 ' Different
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                ' For numeric types Where is converted with CDbl on every record,
                                ' so a non-numeric value raises a cast exception. Type 62 never
                                ' adds a record.
                                If GetShort(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency
                                If GetSingle(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt
                                If GetDouble(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else '10, 11, 12, 13
                                ' Other types are compared as text with the field as GetField
                                ' returns it.
                                If GetField(REG, e, True) <> Where Then [SINGLE] = True
                        End Select
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                Case 8 ' Compound key
                    text = "G\" & m_IsPrimaryIndex(e) & "\" & FI & "\" & Where
                    Fabsp()
                    ' As in the simple cases, 0, 15 and 16 are kept. A result of 12 steps forward
                    ' and 13 steps back before the walk starts.
                    Select Case Erro
                        Case 0, 15, 16
                        Case 12
                            Erro = 0
                            text = "N\" & Trim(FI)
                            Fabsp()
                        Case 13
                            Erro = 0
                            text = "P\" & Trim(FI)
                            Fabsp()
                        Case Else
                            Erro = 0
                    End Select
                    Do While Erro = 0
                        i = 1
                        KEYMATCH = False
                        ' A compound index has at most five components. The first zero entry from
                        ' C1 ends the list.
                        For REG = 1 To 5
                            Fld = C1(m_IsPrimaryIndex(e), REG)
                            If Fld > 0 Then
                                j = CC(Fld)
                                ' Where is padded with 90 spaces and cut into consecutive slices,
                                ' one per key component, each as wide as CC gives for that field.
                                ' With widths 4 and 6, "ABCD12" gives "ABCD" and "12    ".
                                CONDVALUE = Mid(Where & Space(90), i, j)
                                i = i + j
                                ' A blank later component acts as a wildcard. A non-blank
                                ' component that differs ends the whole walk, not just this
                                ' record. KEYMATCH is set once any component equals its slice.
                                If GetField(NREG, Fld, True) = CONDVALUE Then
                                    KEYMATCH = True
                                Else
                                    If REG = 1 Then
                                        If CONDVALUE <> "" Then
                                            KEYMATCH = False
                                            Exit Do
                                        End If
                                    End If
                                    If REG > 1 Then
                                        If Trim(CONDVALUE) <> "" Then
                                            KEYMATCH = False
                                            Exit Do
                                        End If
                                    End If
                                End If
                            Else
                                Exit For
                            End If
                        Next REG
                        If KEYMATCH Then NNregs.Add(NREG)
                        text = "N\" & FI
                        Fabsp()
                    Loop
                    Erro = 0
            End Select
            ' Modified 31/01/2000 ( Possible CODE improvement )
            ' This part will force the search to be happened
            ' by moving on the records instead of using the Production
            ' File. I'm leaving the code for now. In the future I should
            ' evaluate if I can replace the content of the files for real
            ' Values and create a binary instead of physical text files
        Else
            Select Case F
                Case 1 ' >=
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                If GetShort(REG, e) >= CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency  ' What if BigInteger, decimal
                                If GetSingle(REG, e) >= CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt ' Decimals may have variable length
                                If GetDouble(REG, e) >= CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) >= CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else '10, 11, 12, 13
                                If GetField(REG, e, True) >= Where Then [SINGLE] = True
                        End Select
                        ' NNregs is an array for all the CONDS..
                        ' It may contain records already selected
                        ' in a previous single filter search
                        ' according to filter condition order
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                Case 2 ' <=
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                If GetShort(REG, e) <= CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency
                                If GetSingle(REG, e) <= CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt
                                If GetDouble(REG, e) <= CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) <= CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else '10, 11, 12, 13
                                If GetField(REG, e, True) <= Where Then [SINGLE] = True
                        End Select
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                Case 3
                    ' Equality without an index goes through DoSearch, with the value first
                    ' converted to the field type. Only a value left as text is compared as text.
                    NNregs = DoSearch(e, CorrectType(e, Where), NNregs, CorrectType(e, Where) = Where)
                Case 4 ' >
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                If GetShort(REG, e) > CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency
                                If GetSingle(REG, e) > CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt
                                If GetDouble(REG, e) > CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) > CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else '10, 11, 12, 13
                                If GetField(REG, e, True) > Where Then [SINGLE] = True
                        End Select
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                Case 5 ' <
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                If GetShort(REG, e) < CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency
                                If GetSingle(REG, e) < CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt
                                If GetDouble(REG, e) < CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) < CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else ' 10, 11, 12, 13
                                If GetField(REG, e, True) < Where Then [SINGLE] = True
                        End Select
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                Case 6 ' like
                    ' This will work under an static index approach.
                    ' It could eventually work by scanning the file
                    ' against the value in an M_MaxMem (currently
                    ' set at record level but to be set at field level)
                    ' for the field e
                    ' 26-01-2000 ****
                    ' e set to zero , search within
                    ' any field in the table.. 'VarIndex.cls' is called
                    ' It lacks the code for files not opened in the moment
                    ' Actually, it lacks an smarter algorithm. It could use
                    ' queued strings, lists of pointers or Recs.
                    ' Variable length search is not supported.. for now
                    ' *****************************
                    ' 10-10-2000 Similar to search commands we better go for
                    ' index
                    If e = -1 Then
                        e = 0
                        NNregs = DoSearch(e, VariosIdx.CleanCondition(Where), NNregs, True)
                        Dim OtherList As New Collections.ArrayList
                        ' REmove the others just in the case that this Table
                        ' Contains any Field declared as 'Only In Memory' ?
                        ' Is this code necessary?
                        ' It should be avoided in M_MaxMem
                        For x As Integer = 1 To TP
                            'REstricted Indexes might be not needed, but with
                            'this; I think it should be as ok as anything
                            'Maybe, the use of the simple index idea
                            If D(x) = 62 Then
                                ' Actually it should be done in a second
                                ' thought
                                OtherList = DoSearchMem(x, VariosIdx.CleanCondition(Where), OtherList, True)
                                NNregs = MergeNNregs(NNregs, OtherList)
                            End If
                        Next
                    ElseIf e = 0 Then
                        NNregs = DoSearch(e, VariosIdx.CleanCondition(Where), NNregs, True)
                    ElseIf D(e) = 62 Then 'Is Filtered Field 'e' in Memory (Yes)
                        NNregs = DoSearchMem(e, VariosIdx.CleanCondition(Where), NNregs, True)
                    Else
                        NNregs = DoSearch(e, VariosIdx.CleanCondition(Where), NNregs, True)
                    End If
                Case 7 ' Different
                    For REG = 1 To LOF(FI) / REGLEN
                        [SINGLE] = False
                        Select Case D(e)
                            Case 1 ' integer
                                If GetShort(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 2, 6 ' Single, Currency
                                If GetSingle(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 3, 7, 80 To 89 ' Double, decimal, serial BigInt
                                If GetDouble(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 4 ' Long
                                If GetLong(REG, e) <> CDbl(Where) Then [SINGLE] = True
                            Case 62 ' When was this being used??
                                '62 In Memory
                            Case Else ' 10, 11, 12, 13
                                If GetField(REG, e, True) <> Where Then [SINGLE] = True
                        End Select
                        If [SINGLE] Then NNregs.Add(REG)
                        ' Scanning or Conditioning?
                        If ISPROGRESS Then
                            If REG Mod COUPER = 0 Then RaiseEvent Progress(CInt(REG / COUPER))
                        End If
                    Next REG
                ' Conditions 8 and 9 leave NNregs unchanged.
                Case 8, 9
                Case 10
                    Dim RecsPerBlock As Long = 0
                    Dim BlockSize As Long = 0
                    Dim Chunk As String = ""
                    Dim FilePos As Long = 0
                    Dim StartPos As Long = 0
                    Dim FoundAt As Long = 0
                    ' The block holds about 32767 bytes of whole records. With REGLEN 100 that is
                    ' CLng(327.67) = 328 records and a BlockSize of 32800.
                    RecsPerBlock = CLng(32767 / REGLEN)
                    BlockSize = RecsPerBlock * REGLEN
                    Chunk = Space(CInt(BlockSize))
                    Seek(FI, 1)
                    FilePos = 1
                    Do While FilePos < LOF(FI)
                        FileGet(FI, Chunk, FilePos)
                        StartPos = 1
                        Do
                            ' The search ignores case because CompareMethod.Text is used.
                            FoundAt = InStr(CInt(StartPos), Chunk, Where, CompareMethod.Text)
                            If FoundAt = 0 Then Exit Do
                            ' This converts a byte offset into a record number. With REGLEN 100,
                            ' FilePos 1 and FoundAt 250, the result is Int(249 / 100) + 1 = 3.
                            NREG = CLng(Int((FilePos + FoundAt - 2) / REGLEN) + 1)
                            NNregs.Add(NREG)
                            ' The next search resumes after the matched record, so one record is
                            ' added at most once per block.
                            StartPos = NREG * REGLEN - FilePos + 2
                        Loop
                        FilePos = FilePos + BlockSize
                    Loop
            End Select
        End If
        ' Each record is returned once, so one that an earlier OR condition already listed is not
        ' listed again.
        Return New System.Collections.ArrayList(NNregs.Cast(Of Object).Select(Function(R) CLng(R)).Distinct().ToArray())
3:
    End Function

End Class

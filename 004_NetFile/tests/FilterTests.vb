' Filter, seek and sort, through NSFile as a caller uses them.
Public Class FilterTests
    ' Four articles: key 1 codigo, key 2 grupo + codigo, key 3 grupo, key 4 fecha; the rest is
    ' unindexed, with lower-case text and a two-letter pais last in the record.
    Private Shared Function Articles() As NSFile
        Dim Dir As String = NewFolder()
        ' Each field spec reads name:type:width, with type codes as NSFile.D uses them (4 integer,
        ' 3 double, 5 six-char date, 1 short). Index entries that share a leading number form one
        ' key in listed order, so key 2 is field 6 (width 2) followed by field 1 (width 4).
        Define(Dir, "ARTIC", "Articulos", {"codigo:10:4", "nombre:10:12", "cantidad:4:4", "precio:3:8", "fecha:5:6", "grupo:10:2", "corto:1:2", "pais:10:2"},
               {"1:1:1:4", "2:6:1:2", "2:1:1:4", "3:6:1:2", "4:5:1:6"})
        Dim T As New NSFile()
        ' The data file name is the table name plus 01, the same form the receipt test builds by
        ' hand.
        T.OpenFile(Dir & "artic01.nsd", Dir)
        ' Inserted in this order, the rows get record numbers 1 to 4, which is also their key 1
        ' order. The SeekKey expectations rely on both.
        For Each Row As String In {"A001|tornillo|10|1.5|01/02/2023|ab|3|es", "A002|tuerca|7|2.25|15/03/2023|cd|7|pt",
                                   "B001|arandela|25|0.5|01/02/2023|ab|7|es", "B002|clavo|7|3|20/12/2022|cd|9|fr"}
            Dim V() As String = Row.Split("|"c)
            T.AddNew()
            ' In AddNew mode the Fields setter only buffers each value. Update then hands all of
            ' them to ins(), so no field needs an edited flag.
            For Field As Integer = 1 To 8
                T.Fields(Field) = V(Field - 1)
            Next
            T.Update()
        Next
        Return T
    End Function

    ' The codes of the records walked with MoveFirst/MoveNext: in walk order, or sorted when the
    ' condition is given here (filters may list their matches in key or record order).
    Private Shared Function Codes(ByVal T As NSFile, Optional ByVal Condition As String = Nothing) As String
        If Condition IsNot Nothing Then T.Filter(Condition)
        Dim Found As New List(Of String)
        T.MoveFirst()
        Do While Not T.Eof
            Found.Add(Trim(T.Fields("codigo")))
            T.MoveNext()
        Loop
        ' Only filtered walks are sorted here, so the Sort test checks the walk order itself.
        If Condition IsNot Nothing Then Found.Sort()
        Return String.Join(",", Found)
    End Function

    ''' <summary>
    ''' Numbers and dates compare by value. For example, fecha &gt; 01/02/2023 keeps 15/03/2023 but
    ''' drops 20/12/2022, which as plain text would sort after 01/02/2023.
    ''' </summary>
    <Theory>
    <InlineData("codigo = A002", "A002")>
    <InlineData("codigo <> A002", "A001,B001,B002")>
    <InlineData("codigo > A002", "B001,B002")>
    <InlineData("codigo >= A002", "A002,B001,B002")>
    <InlineData("codigo < B001", "A001,A002")>
    <InlineData("codigo <= B001", "A001,A002,B001")>
    <InlineData("nombre = clavo", "B002")>
    <InlineData("nombre <> clavo", "A001,A002,B001")>
    <InlineData("nombre > clavo", "A001,A002")>
    <InlineData("nombre <= clavo", "B001,B002")>
    <InlineData("cantidad = 7", "A002,B002")>
    <InlineData("precio = 3", "B002")>
    <InlineData("corto = 7", "A002,B001")>
    <InlineData("pais = pt", "A002")>
    <InlineData("cantidad <> 7", "A001,B001")>
    <InlineData("cantidad >= 10", "A001,B001")>
    <InlineData("precio < 2", "A001,B001")>
    <InlineData("fecha = 01/02/2023", "A001,B001")>
    <InlineData("fecha > 01/02/2023", "A002")>
    Sub ComparisonsOnTextNumbersAndDates(ByVal Condition As String, ByVal Expected As String)
        Dim T As NSFile = Articles()
        Assert.Equal(Expected, Codes(T, Condition))
        T.CloseDB()
    End Sub

    ''' <summary>
    ''' A lower-case pattern matches upper-case codes. {LIKE} and * search any field, since uerc is
    ''' in nombre and pt is in pais. \2\ab seeks key 2 by its leading grupo part.
    ''' </summary>
    <Theory>
    <InlineData("nombre LIKE *ill*", "A001")>
    <InlineData("codigo = a*", "A001,A002")>
    <InlineData("codigo LIKE *01", "A001,B001")>
    <InlineData("{LIKE} uerc", "A002")>
    <InlineData("{LIKE} pt", "A002")>
    <InlineData("* LIKE fr", "B002")>
    <InlineData("pais LIKE sa", "")>
    <InlineData("codigo = A001 and nombre = tornillo", "A001")>
    <InlineData("cantidad = 7 and nombre = clavo", "B002")>
    <InlineData("grupo = ab or codigo = B002", "A001,B001,B002")>
    <InlineData("codigo = A001 or nombre = tornillo", "A001")>
    <InlineData("(codigo = A001 or codigo = B002) and (cantidad = 7)", "B002")>
    <InlineData("ABS(codigo = A001)", "A001")>
    <InlineData("\2\ab", "A001,B001")>
    <InlineData("grupo = ab and corto <> 3", "B001")>
    <InlineData("grupo = cd and cantidad <> 7", "")>
    <InlineData("grupo = cd and corto LIKE 9", "B002")>
    <InlineData("grupo = ab and nombre = arandela", "B001")>
    <InlineData("(grupo = ab or grupo = cd) and nombre = tuerca", "A002")>
    Sub PatternsAndCombinedConditions(ByVal Condition As String, ByVal Expected As String)
        Dim T As NSFile = Articles()
        Assert.Equal(Expected, Codes(T, Condition))
        T.CloseDB()
    End Sub

    ' 002's signature window and PDF: the receipt of a document type and number in repa2.
    <Fact>
    Sub ReceiptOf002IsFoundByKeyFormAndByTipoAndDocumento()
        Dim Dir As String = NewFolder()
        ' Type 62 makes firma a memo field, read back through GetMemo. Key 2 is tipo followed by
        ' documento, which is what the \2\R1234 form seeks.
        Define(Dir, "repa2", "Recibos", {"tipo:10:1", "documento:10:10", "nombre recibi:10:40", "dni recibi:10:12", "fecha recibi:5:6",
               "hora recibi:10:8", "obs recibi:10:60", "firma:62:4"}, {"1:2:1:10", "2:1:1:1", "2:2:1:10"})
        ' Dir loses its trailing backslash here, and the path below adds one back.
        Dim Company As String = Dir.TrimEnd("\"c)
        Dim T As New NSFile()
        T.OpenFile(Company & "\repa2" & "01" & ".nsd", Company)
        For Each Row As String In {"F|1234|Ana Ruiz", "R|1234|Luis Gómez", "R|1235|Eva Sanz"}
            Dim V() As String = Row.Split("|"c)
            T.AddNew()
            T.Fields("tipo") = V(0) : T.Fields("documento") = V(1) : T.Fields("nombre recibi") = V(2)
            ' For 1234, Substring(3) is 4, so dni becomes 12345674Z and hora becomes 10:34.
            T.Fields("dni recibi") = "1234567" & V(1).Substring(3) & "Z" : T.Fields("fecha recibi") = "05/06/2024"
            T.Fields("hora recibi") = "10:3" & V(1).Substring(3) : T.Fields("obs recibi") = "entregado"
            T.Fields("firma") = "iVBORw0KGgo" & V(1)
            T.Update()
        Next
        ' Only one row has both tipo R and documento 1234: the F row shares the number and the
        ' other R row shares the type.
        For Each Lookup As String In {"\2\" & "R" & "1234", "tipo = " & "R" & " and documento = " & "1234"}
            T.Filter(Lookup)
            Assert.Equal(1, T.RecordCount)
            Assert.Equal("Luis Gómez", Trim(T.Fields("nombre recibi")))
            Assert.Equal("12345674Z", Trim(T.Fields("dni recibi")))
            ' The 10-char date is stored in a six-char field and comes back from the Fields getter
            ' through CFECHA with a two-digit year.
            Assert.Equal("05/06/24", T.Fields("fecha recibi"))
            Assert.Equal("10:34", Trim(T.Fields("hora recibi")))
            Assert.Equal("entregado", Trim(T.Fields("obs recibi")))
            Assert.Equal("iVBORw0KGgo1234", T.Fields("firma"))
        Next
        ' With a filter on, RecordCount is the upper bound of Nregs, so no match gives 0.
        T.Filter("\2\R9999")
        Assert.Equal(0, T.RecordCount)
        T.CloseDB()
    End Sub

    <Fact>
    Sub StartPosAndMaxRecordsLimitTheResultThatMovesWalk()
        Dim T As NSFile = Articles()
        ' All four rows match. Start 1 with a limit of 2 keeps only the second and third, A002 and
        ' B001.
        T.Filter("cantidad > 0", 1, 2)
        Assert.Equal(2, T.RecordCount)
        Assert.Equal("A002,B001", Codes(T))
        T.MoveLast()
        Assert.Equal("B001", Trim(T.Fields("codigo")))
        ' BookMark gives B001's record number, 3, not its place 2 in the filtered list.
        Assert.Equal(3, T.BookMark)
        T.MovePrevious()
        Assert.Equal("A002", Trim(T.Fields("codigo")))
        ' FilterCount is already 1, so MovePrevious sets Erro 13 instead of moving, and Bof is
        ' expected to be true.
        T.MovePrevious()
        Assert.True(T.Bof)
        T.CloseDB()
    End Sub

    <Fact>
    Sub EmptyResultHasNoRecordsAndSetsLastError()
        Dim T As NSFile = Articles()
        T.Filter("codigo = ZZZZ")
        Assert.Equal(0, T.RecordCount)
        Assert.NotEqual(0, T.LastError)
        Assert.True(T.Eof)
        ' Once every record is deleted, a condition that matched all four matches none.
        For R As Integer = 1 To 4
            T.Delete(R)
        Next
        T.Filter("codigo > A")
        Assert.Equal(0, T.RecordCount)
        T.CloseDB()
    End Sub

    <Fact>
    Sub SumAddsTheFieldOverTheResult()
        Dim T As NSFile = Articles()
        ' Before any Filter the sum is 0. With grupo ab it covers A001 and B001: cantidad
        ' 10+25=35, precio 1.5+0.5=2, corto 3+7=10.
        Assert.Equal(0, T.sum("cantidad"))
        T.Filter("grupo = ab")
        Assert.Equal(35, T.sum("cantidad"))
        Assert.Equal(2, T.sum("precio"))
        Assert.Equal(10, T.sum("corto"))
        T.CloseDB()
    End Sub

    <Fact>
    Sub SeekKeyFindsByStringAndArrayWithItsOptions()
        Dim T As NSFile = Articles()
        T.Index = 1
        ' SeekKey returns the record number. FixKey pads A0 to the key width 4, so the exact seek
        ' fails. adSeekAfterEQ lands on A001, and Z has nothing after it.
        Assert.Equal(2, T.SeekKey("A002"))
        Assert.Equal("A002", Trim(T.Fields("codigo")))
        Assert.Equal(0, T.SeekKey("A0"))
        Assert.Equal(1, T.SeekKey("A0", NSFile.SeekEnum.adSeekAfterEQ))
        Assert.Equal(0, T.SeekKey("Z", NSFile.SeekEnum.adSeekAfterEQ))
        Assert.Equal(2, T.SeekKey("A003", NSFile.SeekEnum.adSeekBeforeEQ))
        T.SeekKey("A002")
        ' The special key carries index, record number, file and key, so After and Before step
        ' from A002 to records 3 and 1.
        Dim Special As String = T.GetSpecialSeekKeys()
        Assert.EndsWith("\A002", Special)
        Assert.Equal(3, T.SeekKey(Special, NSFile.SeekEnum.adSeekAfter))
        Assert.Equal(1, T.SeekKey(Special, NSFile.SeekEnum.adSeekBefore))
        T.Index = 3
        Assert.Equal(1, T.SeekKey("ab"))
        ' LastEQ walks forward past A001 to B001, the last ab in key 3.
        Assert.Equal(3, T.SeekKey("ab", NSFile.SeekEnum.adSeekLastEQ))
        T.Index = 2
        ' The array parts are joined with no separator into cdB002, the full width of key 2.
        Assert.Equal(4, T.SeekKey({"cd", "B002"}))
        T.Index = 4
        ' 15/03/2023 has 10 chars and goes straight through LFECHA. 15/3/2023 has 9, so it is
        ' first turned into its short date form, and both find record 2.
        Assert.Equal(2, T.SeekKey({"15/03/2023"}))
        Assert.Equal(2, T.SeekKey({"15/3/2023"}))
        T.CloseDB()
    End Sub

    <Fact>
    Sub SortOrdersTheRecordsByOneOrTwoFields()
        Dim T As NSFile = Articles()
        T.Filter("grupo = ab")
        ' Within grupo ab, arandela sorts before tornillo.
        T.Sort("nombre")
        Assert.Equal("B001,A001", Codes(T))
        T.Filter("cantidad > 0")
        ' Descending precio gives 3, 2.25, 1.5, 0.5.
        T.Sort("precio DESC")
        Assert.Equal("B002,A002,A001,B001", Codes(T))
        ' Two fields sort as ab arandela, ab tornillo, cd clavo, cd tuerca.
        T.Sort("grupo+nombre")
        Assert.Equal("B001,A001,B002,A002", Codes(T))
        T.CloseDB()
    End Sub
End Class

' Open and describe a table, read and move through it.
Public Class ReadTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder. NewFolder
    ''' also sets the es-ES culture, which the comma decimals and day-first dates below depend on.
    ''' </summary>
    Private ReadOnly Dir As String = NewFolder()

    ' A table with each numeric type, a date, text and a memo; key 1 = nombre, key 2 = fecha.
    Private Function Receipts() As NSFile
        ' Each key part reads "key:field:start:length". Key 1 takes all 12 characters of field 6
        ' (nombre), and key 2 takes the 6 characters of field 5 (fecha).
        Define(Dir, "CAJAS", "Caja diaria", {"documento:4:4", "unidades:1:2", "precio:2:4", "importe:3:8", "fecha:5:6", "nombre:10:12", "notas:62:4"}, {"1:6:1:12", "2:5:1:6"})
        Dim T As New NSFile()
        T.OpenFile(Dir & "cajas01.nsd", Dir)
        ' Records 1, 2 and 3 are Carmen, Ana and Bruno, so file order differs from the order of
        ' either key. Bruno's memo is left empty.
        For Each Row As String In {"30|3|1,5|4,5|01/02/2024|Carmen|nota C", "10|-2|2,25|-4,5|31/12/1999|Ana|nota A", "20|7|0,5|3,5|15/06/2023|Bruno|"}
            Dim V() As String = Row.Split("|"c)
            T.AddNew()
            For F As Integer = 1 To 7
                T.Fields(F) = V(F - 1)
            Next
            T.Update()
        Next
        Return T
    End Function

    <Fact>
    Public Sub OpenBuildsTheKeyFileAndDescribesTheTable()
        Dim T As NSFile = Receipts()
        T.CloseDB()
        ' Removing the key file makes the next OpenFile build it again, and the single-file
        ' assertion below checks that.
        System.IO.File.Delete(System.IO.Directory.GetFiles(Native(Dir), "*.NSC")(0))
        Assert.Equal(0, T.OpenFile(Dir & "cajas01.nsd", Dir))
        Assert.Equal(7, T.FieldCount)
        Assert.Equal("DOCUMENTO", T.FieldName(1))
        Assert.Equal("NOTAS", T.FieldName(7))
        Assert.Equal({4, 1, 2, 3, 5, 10, 62}, Enumerable.Range(1, 7).Select(Function(F) T.FieldType(F)))
        Assert.Equal(12, T.FieldLength(6))
        ' The record length is the sum of the field widths: 4+2+4+8+6+12+4 = 40.
        Assert.Equal(4 + 2 + 4 + 8 + 6 + 12 + 4, T.RecordLength)
        ' The table name is expected as the data file's name without its "01.nsd" ending, in lower
        ' case.
        Assert.Equal("cajas", T.TableName)
        Assert.Equal("Caja diaria", T.TableDescripcion)
        Assert.Equal(3, T.RecordCount)
        Assert.Single(System.IO.Directory.GetFiles(Native(Dir), "*.NSC"))
        ' Under key 2 (the date), Ana, dated 1999, is expected first.
        T.Index = 2
        T.MoveFirst()
        Assert.Equal("Ana", Trim(T.Fields("nombre")))
        T.CloseDB()
    End Sub

    <Fact>
    Public Sub MovesBothWaysInKeyOrderReadingEveryType()
        Dim T As NSFile = Receipts()
        T.Index = 1
        T.MoveFirst()
        Assert.False(T.Bof)
        ' Dates read back as dd/mm/yy, the name is padded to its 12-character width, and the memo
        ' comes back unpadded.
        Assert.Equal({"10", "-2", "2,25", "-4,5", "31/12/99", "Ana         ", "nota A"}, Enumerable.Range(1, 7).Select(Function(F) T.Fields(F)))
        Assert.Equal("-2", T.Fields("UNIDADES"))
        Assert.Equal("10", T.KField(1))
        ' The second argument is added to the field number: 1 + 2 is field 3, precio.
        Assert.Equal("2,25", T.KField(1, 2))
        Dim Seen As New List(Of String)
        Do While Not T.Eof
            Seen.Add(T.Fields("documento"))
            T.MoveNext()
        Loop
        ' Key 1 orders by name (Ana, Bruno, Carmen), which gives documents 10, 20, 30.
        Assert.Equal({"10", "20", "30"}, Seen)
        T.MoveLast()
        Seen.Clear()
        Do While Not T.Bof
            Seen.Add(T.Fields("documento"))
            T.MovePrevious()
        Loop
        Assert.Equal({"30", "20", "10"}, Seen)
        T.Index = 2
        T.MoveLast()
        Assert.Equal("Carmen", Trim(T.Fields("nombre")))
        Assert.Equal("01/02/24", T.Fields("fecha"))
        ' A key the table lacks fails in the key file, which reports it as error 102.
        T.Index = 50
        Assert.ThrowsAny(Of Exception)(Sub() T.MoveFirst())
        Assert.Equal(102, Err.Number)
        T.CloseDB()
    End Sub

    <Fact>
    Public Sub PositionAndBookMarkPointAtTheRecord()
        Dim T As NSFile = Receipts()
        ' With no filter, a position equals the record number, so position 2 is Ana's record.
        T.Position = 2
        Assert.Equal("10", T.Fields("documento"))
        Assert.Equal(2L, T.BookMark)
        T.BookMark = 3
        Assert.Equal("20", T.Fields("documento"))
        Assert.Equal(3, T.Position)
        ' Only Bruno and Carmen pass the filter. Positions then count within the filter, while
        ' BookMark keeps Carmen's record number, 1.
        T.Filter("nombre >= B")
        Assert.Equal(2, T.RecordCount)
        T.MoveFirst()
        T.MoveNext()
        Assert.Equal(2, T.Position)
        Assert.Equal("Carmen", Trim(T.Fields("nombre")))
        Assert.Equal(1L, T.BookMark)
        T.MovePrevious()
        T.MovePrevious()
        ' The second MovePrevious steps past Bruno, the first filtered record.
        Assert.True(T.Bof)
        T.CloseDB()
    End Sub

    <Fact>
    Public Sub AMissingTableRaises50100WithItsName()
        Dim T As New NSFile()
        ' No definition was written for "falta", so the table cannot be found.
        Dim Raised = Assert.ThrowsAny(Of Exception)(Sub() T.OpenFile(Dir & "falta01.nsd", Dir))
        Assert.Equal(50100, Err.Number)
        Assert.Contains("La tabla falta no existe", Raised.Message)
    End Sub

    ' Opened write-only, the existing key file cannot be read: that is reported, not rebuilt.
    <Fact>
    Public Sub AKeyFileThatCannotBeOpenedRaises50102AndIsKept()
        Receipts().CloseDB()
        Dim Keys As String = System.IO.Directory.GetFiles(Native(Dir), "*.NSC")(0)
        Dim Before() As Byte = System.IO.File.ReadAllBytes(Keys)
        Assert.ThrowsAny(Of Exception)(Sub() Call New NSFile().OpenFile(Dir & "cajas01.nsd", Dir, OpenAccess.Write))
        Assert.Equal(50102, Err.Number)
        ' The key file's bytes are unchanged.
        Assert.Equal(Before, System.IO.File.ReadAllBytes(Keys))
    End Sub
End Class

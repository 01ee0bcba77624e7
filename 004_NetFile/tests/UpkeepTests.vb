' Upkeep through NSFile as a caller uses it: Rebuild, RebuildOld, ReIndex, LockFile, KillDB.
Public Class UpkeepTests
    Private Const Live As String = "Ana|firma de Ana|12,34 Carlos|firma de Carlos|12,34 Diego||12,34"

    ' Receipts keyed by name (key 1) and by type and name (key 2), with a memo between a text and
    ' a number field. Added Carlos, Ana, Beatriz, Diego; Diego has no memo; Beatriz is deleted.
    Private Function Receipts(ByVal Folder As String) As NSFile
        Define(Folder, "REPA2", "Recibos", {"tipo:10:1", "nombre:10:10", "firma:62:4", "importe:3:8"}, {"1:2:1:10", "2:1:1:1", "2:2:1:10"})
        Dim T As New NSFile() : T.OpenFile(Folder & "repa201.nsd", Folder)
        For Each Name As String In {"Carlos", "Ana", "Beatriz", "Diego"}
            T.AddNew() : T.Fields("tipo") = "R" : T.Fields("nombre") = Name : T.Fields("importe") = "12,34"
            T.Fields("firma") = If(Name = "Diego", "", "firma de " & Name) : T.Update()
        Next
        T.Index = 1 : T.SeekKey("BEATRIZ") : T.Delete(T.BookMark)
        Return T
    End Function

    ' The records in the order of a key, as "name|memo|amount".
    Private Function Walk(ByVal T As NSFile, ByVal Key As Integer) As String
        Dim Rows As New List(Of String)
        T.Index = Key : T.MoveFirst()
        Do While Not T.Eof
            Rows.Add(Trim(T.Fields("nombre")) & "|" & T.Fields("firma") & "|" & T.Fields("importe"))
            T.MoveNext()
        Loop
        Return String.Join(" ", Rows)
    End Function

    ' A file of the folder on disk, whatever the case NSFile gave its name; Nothing when missing.
    Private Function Disk(ByVal Folder As String, ByVal Name As String) As String
        Return System.IO.Directory.GetFiles(Native(Folder)).FirstOrDefault(Function(F) String.Equals(System.IO.Path.GetFileName(F), Name, StringComparison.OrdinalIgnoreCase))
    End Function

    <Theory, InlineData(False), InlineData(True)>
    Sub RebuildCompactsTheTableAndKeepsEveryLiveRecordAndMemo(ByVal Old As Boolean)
        Dim Folder As String = NewFolder()
        Dim T As NSFile = Receipts(Folder)
        Assert.Equal(0, If(Old, T.RebuildOld(), T.Rebuild()))
        T.OpenFile(Folder & "repa201.nsd", Folder)
        Assert.Equal(3, T.RecordCount)
        Assert.Equal(Live, Walk(T, 1))
        Assert.Equal(Live, Walk(T, 2))
        ' Compacted in file order Carlos, Ana, Diego; the voided record and its memo are gone.
        T.Index = 1
        Assert.Equal(3L, T.SeekKey("DIEGO"))
        Assert.Equal(0L, T.SeekKey("BEATRIZ"))
        T.CloseDB()
        Assert.DoesNotContain("Beatriz", System.IO.File.ReadAllText(Disk(Folder, "repa201.nsw")))
    End Sub

    ' An empty table's memo file is replaced under its own name, not the unsuffixed table's.
    <Theory, InlineData(False), InlineData(True)>
    Sub RebuildOfAnEmptyTableReplacesItsOwnMemoFile(ByVal Old As Boolean)
        Dim Folder As String = NewFolder()
        Define(Folder, "REPA2", "Recibos", {"nombre:10:10", "firma:62:4"}, {"1:1:1:10"})
        System.IO.File.WriteAllText(Native(Folder & "repa2.nsw"), "memo de otra tabla")
        Dim T As New NSFile() : T.OpenFile(Folder & "repa201.nsd", Folder)
        If Old Then T.RebuildOld() Else T.Rebuild()
        T.CloseDB()
        Assert.NotNull(Disk(Folder, "repa2.nsw"))
        Assert.Null(Disk(Folder, "repa201.zzz"))
    End Sub

    ' Ten keys, as many as a table takes: the key file Rebuild makes holds all ten.
    <Fact>
    Sub RebuildKeysATableWithAllTenIndexes()
        Dim Folder As String = NewFolder()
        Define(Folder, "DIEZC", "Diez claves", {"nombre:10:10"}, Enumerable.Range(1, 10).Select(Function(K) K & ":1:1:10").ToArray())
        Dim T As New NSFile() : T.OpenFile(Folder & "diezc01.nsd", Folder)
        T.Rebuild()
        T.OpenFile(Folder & "diezc01.nsd", Folder)
        For Each Name As String In {"Carlos", "Ana"}
            T.AddNew() : T.Fields("nombre") = Name : T.Update()
        Next
        T.Index = 10
        Assert.Equal(2L, T.SeekKey("ANA"))
        T.CloseDB()
    End Sub

    <Fact>
    Sub RebuildRefusesWhenNoTableIsOpen()
        Dim T As New NSFile()
        Assert.Equal("Base de datos no abierto", Record.Exception(Sub() T.Rebuild()).Message)
        Assert.Equal("Base de datos no abierto", Record.Exception(Sub() T.RebuildOld()).Message)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Sub ReIndexRebuildsASpoiledOrMissingKeyFileAndLeavesTheTableReady(ByVal Spoiled As Boolean)
        Dim Folder As String = NewFolder()
        Dim T As NSFile = Receipts(Folder)
        Dim Keys As String = Disk(Folder, "repa201.nsc")
        If Spoiled Then System.IO.File.WriteAllBytes(Keys, New Byte(2047) {}) Else System.IO.File.Delete(Keys)
        Assert.True(T.ReIndex())
        Assert.Equal(Live, Walk(T, 1))
        Assert.Equal(Live, Walk(T, 2))
        T.Index = 1
        Assert.Equal(4L, T.SeekKey("DIEGO"))
        Assert.Equal(0L, T.SeekKey("BEATRIZ"))
        ' The voided record's number is still free for the next AddNew.
        T.AddNew() : T.Fields("tipo") = "R" : T.Fields("nombre") = "Elena" : T.Fields("importe") = "1" : T.Update()
        Assert.Equal(3L, T.SeekKey("ELENA"))
        T.CloseDB()
    End Sub

    <Fact>
    Sub LockFileLocksAndReleasesAnOpenTable()
        Dim Folder As String = NewFolder()
        Dim T As NSFile = Receipts(Folder)
        T.LockFile(True)
        Assert.Equal(Live, Walk(T, 1))
        T.LockFile(False)
        T.AddNew() : T.Fields("tipo") = "R" : T.Fields("nombre") = "Elena" : T.Fields("importe") = "1" : T.Update()
        Assert.Equal(Live & " Elena||1", Walk(T, 1))
        T.CloseDB()
    End Sub

    <Fact>
    Sub KillDBRemovesTheDataKeyAndMemoFilesOnlyWhenConfirmed()
        Dim Folder As String = NewFolder()
        Dim T As NSFile = Receipts(Folder)
        Dim Names() As String = {"repa201.nsd", "repa201.nsc", "repa201.nsw"}
        T.KillDB(False)
        Assert.All(Names, Sub(Name) Assert.NotNull(Disk(Folder, Name)))
        T.KillDB(True)
        Assert.All(Names, Sub(Name) Assert.Null(Disk(Folder, Name)))
        Assert.NotNull(Disk(Folder, "repa2.nsa"))
    End Sub
End Class

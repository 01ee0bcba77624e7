' AddNew, Edit, Update, AddToField and Delete, with the key file kept in step.
Public Class WriteTests
    ' One field of every type; key 1 is the document, key 2 the type and the document.
    Private Function Open(ByVal Folder As String, Optional ByVal NewTable As Boolean = True) As NSFile
        ' Key 2 has two parts: the one-character tipo (field 11), then the six-character
        ' documento. Passing False reopens the existing files without writing the definition
        ' again.
        If NewTable Then Define(Folder, "RECIB", "Recibos", {"documento:10:6", "nombre:10:20", "largo:4:4", "corto:1:2", "peso:2:4", "importe:3:8", "fecha:5:6", "firma:62:4", "clave:21:14", "cuando:65:8", "tipo:10:1"}, {"1:1:1:6", "2:11:1:1", "2:1:1:6"})
        Dim T As New NSFile()
        T.OpenFile(Folder & "recib01.nsd", Folder)
        Return T
    End Function

    ''' <summary>
    ''' Fills every field except fecha, firma and clave, and always sets tipo "R". Key 2 therefore
    ''' orders these records just as key 1 does.
    ''' </summary>
    Private Sub Add(ByVal T As NSFile, ByVal Documento As String, ByVal Nombre As String)
        T.AddNew() : T.Fields("documento") = Documento : T.Fields("nombre") = Nombre : T.Fields("tipo") = "R"
        T.Fields("largo") = "70000" : T.Fields("corto") = "-7" : T.Fields("peso") = "1,5" : T.Fields("importe") = "1234,56"
        T.Fields("cuando") = "25/12/2023 14:30:05"
        T.Update()
    End Sub

    ' "record:documento:nombre" of every record, in the order of the given key.
    Private Function Walk(ByVal T As NSFile, ByVal Key As Integer) As String
        Dim Seen As New List(Of String)
        T.Index = Key : T.MoveFirst()
        Do While Not T.Eof
            ' BookMark is the record number, so each entry reads like "2:000002:Luis".
            Seen.Add(T.BookMark & ":" & Trim(T.Fields("documento")) & ":" & Trim(T.Fields("nombre")))
            T.MoveNext()
        Loop
        Return String.Join(" ", Seen)
    End Function

    ''' <summary>
    ''' Returns the Err number left by the failing call, or 0 when the call raises nothing.
    ''' </summary>
    Private Function ErrorOf(ByVal Action As Action) As Integer
        Try
            Action()
        Catch ex As Exception
            Return Err.Number
        End Try
        Return 0
    End Function

    <Fact>
    Sub AddNewStoresEveryFieldTypeAndReadsItBackAfterReopening()
        Dim Dir As String = NewFolder()
        Dim T As NSFile = Open(Dir)
        T.AddNew()
        T.Fields("documento") = "000001" : T.Fields("nombre") = "Ana" : T.Fields("largo") = "70000" : T.Fields("corto") = "-7"
        T.Fields("peso") = "1,5" : T.Fields("importe") = "1234,56" : T.Fields("fecha") = "25/12/2023" : T.Fields("firma") = "Firmado por Ana"
        T.Fields("clave") = "Abc123" : T.Fields("cuando") = "25/12/2023 14:30:05" : T.Fields("tipo") = "R"
        T.Update()
        T.CloseDB()

        T = Open(Dir, False)
        T.MoveFirst()
        ' The name comes back padded to 20 characters, the date as dd/mm/yy, the encrypted clave
        ' as the plain "Abc123", and the date-time in full.
        Assert.Equal({"000001", "Ana".PadRight(20), "70000", "-7", "1,5", "1234,56", "25/12/23", "Firmado por Ana", "Abc123", "25/12/2023 14:30:05", "R"},
                     Enumerable.Range(1, T.FieldCount).Select(Function(F) T.Fields(F)).ToArray())
        ' A shorter memo is rewritten in its own slot.
        T.Edit() : T.Fields("firma") = "Por Eva" : T.Update()
        Assert.Equal("Por Eva", T.Fields("firma"))
        T.CloseDB()
    End Sub

    <Fact>
    Sub AddNewWithTheDateTimeUnsetStoresTheEmptyDateTime()
        Dim T As NSFile = Open(NewFolder())
        T.AddNew() : T.Fields("documento") = "000002" : T.Fields("nombre") = "Luis" : T.Fields("tipo") = "F"
        T.Update()
        T.MoveFirst()
        ' An unset numeric field reads back as "0".
        Assert.Equal({"000002", "0"}, {T.Fields("documento"), T.Fields("largo")})
        ' The zero date-time, which Fields writes as its time alone.
        Assert.Equal(Date.MinValue, CDate(T.Fields("cuando")))
        T.CloseDB()
    End Sub

    <Fact>
    Sub EditWritesEachFieldToItsWidthAndMovesTheRecordWhenItsKeyChanges()
        Dim T As NSFile = Open(NewFolder())
        Add(T, "000001", "Ana") : Add(T, "000002", "Luis") : Add(T, "000003", "Eva")
        T.Index = 1 : T.MoveFirst()
        ' Ana's documento changes from 000001 to 000009, so both keys must move her to the end
        ' while her record number stays 1.
        T.Edit() : T.Fields("largo") = "-5" : T.Fields("corto") = "-9" : T.Fields("documento") = "000009" : T.Update()

        Assert.Equal("2:000002:Luis 3:000003:Eva 1:000009:Ana", Walk(T, 1))
        Assert.Equal("2:000002:Luis 3:000003:Eva 1:000009:Ana", Walk(T, 2))
        T.MoveLast()
        ' Walk left key 2 current, so MoveLast lands on Ana. The fields she did not edit keep
        ' their values.
        Assert.Equal({"-5", "-9", "1,5", "1234,56"}, {T.Fields("largo"), T.Fields("corto"), T.Fields("peso"), T.Fields("importe")})
        ' The keys moved with the record, so Delete finds them.
        T.Delete(1)
        Assert.Equal("2:000002:Luis 3:000003:Eva", Walk(T, 1))
        T.CloseDB()
    End Sub

    <Fact>
    Sub AddToFieldAndAddToKFieldAddInPlaceByType()
        Dim T As NSFile = Open(NewFolder())
        Add(T, "000001", "Ana") : Add(T, "000002", "Luis")
        T.BookMark = 1
        ' corto goes -7+3 = -4, largo 70000-70001 = -1, peso 1,5+1 = 2,5 and importe 1234,56+1 =
        ' 1235,56. No Edit or Update is called, and the result still stands after moving to record
        ' 2.
        T.AddToField("corto", 3) : T.AddToField("largo", -70001) : T.AddToField("peso", 1) : T.AddToField("importe", 1)
        ' AddToKField takes the field's number in the definition plus an offset: 3 + 1 is corto.
        T.AddToKField(3, 100, 1) : T.AddToKField(2, 12, 0)

        ' corto reaches -4+100 = 96. Adding 12 to the text field nombre is expected to leave "
        ' 12", padded to 20.
        Assert.Equal({"-1", "96", "2,5", "1235,56", " 12".PadRight(20)}, {T.Fields("largo"), T.Fields("corto"), T.Fields("peso"), T.Fields("importe"), T.Fields("nombre")})
        T.BookMark = 2
        Assert.Equal({"70000", "-7"}, {T.Fields("largo"), T.Fields("corto")})
        T.CloseDB()
    End Sub

    <Fact>
    Sub SettingAFieldNeedsEditOrAddNew()
        Dim T As NSFile = Open(NewFolder())
        ' Setting a field with neither AddNew nor Edit is refused with 50200.
        Assert.Equal(50200, ErrorOf(Sub() T.Fields("nombre") = "Ana"))
        T.MoveFirst()
        T.Edit()
        ' On an empty table, Edit still leaves Fields refusing, this time with 50201.
        Assert.Equal(50201, ErrorOf(Sub() T.Fields("nombre") = "Ana"))
        Add(T, "000001", "Ana")
        ' Update ends the edit, so a further value needs a new Edit.
        Assert.Equal(50200, ErrorOf(Sub() T.KField(2) = "Eva"))
        T.CloseDB()
    End Sub

    <Fact>
    Sub EncryptedTextTakesTwiceItsLengthPlusOneAndNoMore()
        ' 14 characters hold 6. Each "zzzzzz" had a fair chance to loop for ever in Kripto.
        Dim Dir As String = NewFolder()
        ' Runs on a task so that an endless loop shows up as a failed wait, not a stuck test run.
        Dim Work As Task = Task.Run(Sub()
                                        Dim W As NSFile = Open(Dir)
                                        Add(W, "000001", "Ana")
                                        For Round As Integer = 1 To 10
                                            ' Writes the same value ten times over one record,
                                            ' each a new chance for the encryption to loop.
                                            W.MoveFirst() : W.Edit() : W.Fields("clave") = "zzzzzz" : W.Update()
                                        Next
                                        W.AddNew() : W.Fields("documento") = "000002" : W.Fields("clave") = "zzzzzz" : W.Fields("cuando") = "1/1/2024" : W.Update()
                                        W.CloseDB()
                                    End Sub)
        Assert.True(Work.Wait(20000), "Kripto never ended")

        Dim T As NSFile = Open(Dir, False)
        T.MoveLast()
        Assert.Equal("zzzzzz", T.Fields("clave"))
        T.MoveFirst()
        Assert.Equal("zzzzzz", T.Fields("clave"))
        T.Edit() : T.Fields("clave") = "zzzzzzz"
        ' A 14-character field holds 2×6+1 = 13 characters for six letters, but seven would need
        ' 15. Edit then fails with 55555.
        Assert.Equal(55555, ErrorOf(Sub() T.Update()))
        T.AddNew() : T.Fields("documento") = "000003" : T.Fields("clave") = "zzzzzzz" : T.Fields("cuando") = "1/1/2024"
        ' The same overlong value on a new record fails with a message that names the password.
        Assert.Contains("Password", Assert.ThrowsAny(Of Exception)(Sub() T.Update()).Message)
        T.CloseDB()
    End Sub

    <Fact>
    Sub DeleteVoidsTheRecordAndItsKeysAndAddNewReusesItsNumber()
        Dim Dir As String = NewFolder()
        Dim T As NSFile = Open(Dir)
        Add(T, "000001", "Ana") : Add(T, "000002", "Luis") : Add(T, "000003", "Eva")
        ' Delete takes a record number, here Luis's.
        T.Delete(2)

        Assert.Equal("1:000001:Ana 3:000003:Eva", Walk(T, 1))
        Assert.Equal("1:000001:Ana 3:000003:Eva", Walk(T, 2))
        Dim Data() As Byte = System.IO.File.ReadAllBytes(Native(Dir & "recib01.nsd"))
        ' Records start at offset 0 with no header, so record 2 begins at RecordLength, and its
        ' first bytes carry the void mark.
        Assert.Equal("ANULADO", System.Text.Encoding.ASCII.GetString(Data, T.RecordLength, 7))
        ' Rosa takes the freed number 2, so the count is back to 3.
        Add(T, "000004", "Rosa")
        Assert.Equal(3, T.RecordCount)
        Assert.Equal("1:000001:Ana 3:000003:Eva 2:000004:Rosa", Walk(T, 2))
        T.CloseDB()
    End Sub

    <Fact>
    Sub KeysRebuiltOverDeletedRecordsReachEveryLiveRecordAndAddNewOverwritesNone()
        Dim Dir As String = NewFolder()
        Dim T As NSFile = Open(Dir)
        Add(T, "000001", "Ana") : Add(T, "000002", "Luis") : Add(T, "000003", "Eva") : Add(T, "000004", "Rosa")
        T.Delete(2)
        T.CloseDB()
        ' The extension is compared in lower case because NSFile may give the key file's name in
        ' either case.
        For Each KeyFile As String In System.IO.Directory.GetFiles(Native(Dir), "*.*")
            If KeyFile.ToLower().EndsWith(".nsc") Then System.IO.File.Delete(KeyFile)
        Next

        T = Open(Dir, False)
        ' Keys built again on reopening skip the voided record 2.
        Assert.Equal("1:000001:Ana 3:000003:Eva 4:000004:Rosa", Walk(T, 1))
        Add(T, "000005", "Pablo") : Add(T, "000006", "Marta")
        ' Pablo reuses number 2, and Marta gets the new number 5, leaving records 3 and 4
        ' untouched.
        Assert.Equal("1:000001:Ana 3:000003:Eva 4:000004:Rosa 2:000005:Pablo 5:000006:Marta", Walk(T, 1))
        T.CloseDB()
    End Sub
End Class

' A caller's part of NetFile: puts the receipts table definition that ships beside this program
' into a folder, opens the table there, adds the receipts given on the command line and finds
' the last one again by key and by condition, as 002's signature window does.
'   NetFileExample.exe <folder> <type> <number> <name> [<type> <number> <name> ...]
Module Program
    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 4 OrElse (Args.Length - 1) Mod 3 <> 0 Then
            Console.WriteLine("Uso: NetFileExample <carpeta> <tipo> <número> <nombre> [...]")
            Return 1
        End If
        ' NetFile takes Windows-style names; the copy is made with this system's separator.
        Dim Folder As String = Args(0).TrimEnd("\"c)
        Dim Local As String = Folder.Replace("\"c, IO.Path.DirectorySeparatorChar)
        IO.Directory.CreateDirectory(Local)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "REPA2.nsa"), IO.Path.Combine(Local, "REPA2.nsa"), True)

        Dim Recibos As New NetFile.NSFile()
        Recibos.OpenFile(Folder & "\repa201.nsd", Folder)
        Dim Tipo As String = "", Numero As String = ""
        For i As Integer = 1 To Args.Length - 3 Step 3
            Tipo = Args(i) : Numero = Args(i + 1)
            Recibos.AddNew()
            Recibos.Fields("tipo") = Tipo
            Recibos.Fields("documento") = Numero
            Recibos.Fields("nombre recibi") = Args(i + 2)
            Recibos.Update()
        Next
        Console.WriteLine("Recibos en la tabla: " & Recibos.RecordCount)

        For Each Condicion As String In {"\2\" & Tipo & Numero, "tipo = " & Tipo & " and documento = " & Numero}
            Recibos.Filter(Condicion)
            Console.Write("Filter(""" & Condicion & """): " & Recibos.RecordCount & " recibo(s)")
            If Recibos.RecordCount > 0 Then
                Console.Write(": " & Recibos.Fields("tipo") & " " & Trim(Recibos.Fields("documento")) & " " & Trim(Recibos.Fields("nombre recibi")))
            End If
            Console.WriteLine()
        Next
        Recibos.CloseDB()
        Return 0
    End Function
End Module

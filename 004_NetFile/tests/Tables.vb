' Makes table definitions for the tests in the slot layout that NSFile's file() reads: a
' 4000-byte header of 33-byte slots; slot 0 holds the field count and the description, slot N
' field N (length, type, name, field number), then one "I" slot per key part.
Module Tables
    ' A new empty folder, named Windows-style (backslashes, ending in one) as NSFile expects.
    Function NewFolder() As String
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Dim Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "nsf" & Guid.NewGuid().ToString("N").Substring(0, 8))
        System.IO.Directory.CreateDirectory(Folder)
        Return Folder.Replace("/", "\") & "\"
    End Function

    Function Native(ByVal WindowsName As String) As String
        Return WindowsName.Replace("\", "/")
    End Function

    ' Fields as "name:type:length"; key parts as "key:field:start:length" (key 10 is stored as ":").
    Sub Define(ByVal Folder As String, ByVal Table As String, ByVal Description As String, ByVal Fields() As String, Optional ByVal KeyParts() As String = Nothing)
        Dim Header As New System.Text.StringBuilder(Two(Fields.Length) & Space(6) & Description.PadRight(25))
        For Number As Integer = 1 To Fields.Length
            Dim F() As String = Fields(Number - 1).Split(":"c)
            Header.Append(Space(4) & Two(CInt(F(2))) & Two(CInt(F(1))) & F(0).PadRight(23) & Two(Number))
        Next
        For Each Part As String In If(KeyParts, New String() {})
            Dim K() As String = Part.Split(":"c)
            Header.Append("I" & ChrW(48 + CInt(K(0))) & Two(CInt(K(1))) & Two(CInt(K(2))) & Two(CInt(K(3))) & Space(25))
        Next
        System.IO.File.WriteAllText(Native(Folder & Table & ".nsa"), Header.ToString().PadRight(4000), System.Text.Encoding.GetEncoding(1252))
    End Sub

    Private Function Two(ByVal Value As Integer) As String
        Return Value.ToString("00")
    End Function
End Module

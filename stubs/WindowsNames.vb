' Stand-in for five members of Microsoft.VisualBasic.FileSystem, FileOpen, FileLen, Dir, Kill and
' Rename, as NSFile calls them. NSFile names its files as Windows does: backslashes, and any case
' for a name that exists. Mono's members take a name as it is written, so each name is resolved
' here as Windows would (either slash separates; each part that exists matches whatever its case;
' a part that does not exist yet keeps the case given) and handed on to Mono's member. Compiled
' into NetFile, so that NSFile's unqualified calls reach it.
Module WindowsNames
    Function WindowsPath(ByVal Name As String) As String
        Dim Path As String = If(Name.StartsWith("\") OrElse Name.StartsWith("/"), "/", "")
        For Each Part As String In Name.Split("\"c, "/"c)
            If Part = "" Then Continue For
            Dim Folder As String = If(Path = "", ".", Path)
            Dim Found As String = Part
            If Not System.IO.File.Exists(System.IO.Path.Combine(Folder, Part)) AndAlso Not System.IO.Directory.Exists(System.IO.Path.Combine(Folder, Part)) AndAlso System.IO.Directory.Exists(Folder) Then
                For Each Entry As String In System.IO.Directory.EnumerateFileSystemEntries(Folder)
                    If String.Equals(System.IO.Path.GetFileName(Entry), Part, StringComparison.OrdinalIgnoreCase) Then Found = System.IO.Path.GetFileName(Entry) : Exit For
                Next
            End If
            Path = System.IO.Path.Combine(Path, Found)
        Next
        Return Path
    End Function

    Sub FileOpen(ByVal FileNumber As Integer, ByVal FileName As String, ByVal Mode As OpenMode, Optional ByVal Access As OpenAccess = OpenAccess.Default, Optional ByVal Share As OpenShare = OpenShare.Default, Optional ByVal RecordLength As Integer = -1)
        Microsoft.VisualBasic.FileSystem.FileOpen(FileNumber, WindowsPath(FileName), Mode, Access, Share, RecordLength)
    End Sub

    Function FileLen(ByVal PathName As String) As Long
        Return Microsoft.VisualBasic.FileSystem.FileLen(WindowsPath(PathName))
    End Function

    Function Dir(ByVal PathName As String, Optional ByVal Attributes As FileAttribute = FileAttribute.Normal) As String
        Return Microsoft.VisualBasic.FileSystem.Dir(WindowsPath(PathName), Attributes)
    End Function

    Sub Kill(ByVal PathName As String)
        Microsoft.VisualBasic.FileSystem.Kill(WindowsPath(PathName))
    End Sub

    Sub Rename(ByVal OldPath As String, ByVal NewPath As String)
        Microsoft.VisualBasic.FileSystem.Rename(WindowsPath(OldPath), WindowsPath(NewPath))
    End Sub
End Module

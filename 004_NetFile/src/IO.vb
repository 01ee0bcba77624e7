Namespace IO
    ' Numbers kept in strings as their little-endian bytes, one character per byte in code page
    ' 1252, so that FilePut writes exactly those bytes.
    Module CVDMKD
        Private ReadOnly Bytes As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        Function MKI(ByVal Value As Short) As String
            Return Bytes.GetString(BitConverter.GetBytes(Value))
        End Function

        Function MKL(ByVal Value As Integer) As String
            Return Bytes.GetString(BitConverter.GetBytes(Value))
        End Function

        Function MKS(ByVal Value As Single) As String
            Return Bytes.GetString(BitConverter.GetBytes(Value))
        End Function

        Function MKD(ByVal Value As Double) As String
            Return Bytes.GetString(BitConverter.GetBytes(Value))
        End Function

        Function CVI(ByVal Value As String) As Short
            Return BitConverter.ToInt16(Bytes.GetBytes(Value), 0)
        End Function

        Function CVL(ByVal Value As String) As Integer
            Return BitConverter.ToInt32(Bytes.GetBytes(Value), 0)
        End Function

        ' Locks the whole file while the key file is updated.
        Sub FileLock(ByVal FileNumber As Integer)
            Lock(FileNumber)
        End Sub

        Sub FileUnlock(ByVal FileNumber As Integer)
            Unlock(FileNumber)
        End Sub
    End Module
End Namespace

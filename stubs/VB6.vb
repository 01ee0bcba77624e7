' Stand-in for the VB6 compatibility library's CopyArray, which can't be had here: a copy of
' the array, compiled into NetFile.
Namespace Global.Microsoft.VisualBasic.Compatibility
    Module VB6
        Function CopyArray(ByVal Source As Array) As Array
            Return CType(Source.Clone(), Array)
        End Function
    End Module
End Namespace

' Sorts used by Sort and MergeNNregs: XRegs holds positions into varWords or varDoubles and is
' put in the order of the values it points to; records with equal values keep their order.
Module NQSort
    Public XRegs() As Integer
    Public varWords() As String
    Public varDoubles() As Double

    Public Sub ManualQSSA()
        XRegs = XRegs.OrderBy(Function(X) varWords(X), StringComparer.Ordinal).ToArray()
    End Sub

    Public Sub ManualQSDA()
        XRegs = XRegs.OrderBy(Function(X) varDoubles(X)).ToArray()
    End Sub

    Public Function SortLong(ByVal Values() As Long) As Long()
        Array.Sort(Values)
        Return Values
    End Function
End Module

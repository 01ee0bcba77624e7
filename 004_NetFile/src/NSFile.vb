' Holds the state of a fixed-length record file: per-field type codes, lengths and key fields,
' plus a filter whose matching record numbers are kept in Nregs with FilterCount as the cursor
' into that list. BookMark reads and moves the current record, going through the filter list when
' a filter is on and through NREG otherwise. sum walks every filtered record and reads the field
' with the reader that matches its type code. Doparens and FilterGetCondition turn filter text
' into a field number, a condition code and a key value converted to the field's stored form. Bof
' and Eof are derived only from the error code the last operation left in Erro.
Imports NetFile.IO
Imports System.Runtime.InteropServices

<ProgId("NetFile.NSFile")>
Partial Public Class NSFile

#Region "Declaraciones"
    Private NL As Integer
    Private KeysPerLevel() As Integer
    Private PagePos() As Integer
    Private FirstKey() As String
    Private LastKey() As String
    Private TypeEncodingFile As System.Text.Encoding
    Private IsOpened As Boolean
    Private FI As Integer
    Private FieldNames() As String
    Private Const MaxFiles As Integer = 1
    Private REGLEN As Integer
    Private File_Name As String
    ''' <summary>
    ''' Record numbers that pass the current filter, read from index 1 upward by BookMark and sum.
    ''' </summary>
    Private Nregs() As Long
    Private c() As String
    Private CC() As Integer
    ''' <summary>
    ''' Type code of each field, by field number; it picks the reader in sum and the key conversion
    ''' in CorrectType and FilterGetCondition.
    ''' </summary>
    Private D() As Integer
    ''' <summary>
    ''' Length of each field, by field number, returned by the default FieldLength property.
    ''' </summary>
    Private E() As Integer
    Private O() As Integer
    ''' <summary>
    ''' Field number used by each key, read through GetKeyField.
    ''' </summary>
    Private t() As Integer 'Numero de tipos
    Private TP As Integer 'Longitud de tipos
    Private M_EditMode As MEditMode
    Private M_Fields() As String
    Private M_FieldEdited() As Boolean
    Private M_IsIndex() As Boolean
    Private FilterCount As Integer
    Private FilterCount1 As Integer
    Private FilterCount2 As Integer
    Private FiMem As Integer
    Private m_FilterOn As Boolean
    Private Const ClNum As Integer = 10
    Private Const CAT As Integer = 5
    Private NuCla As Integer
    Private CMCLAVEN() As Integer
    Private m_StartPos As Integer
    Private m_MaxRegs As Integer
    ''' <summary>
    ''' Code left by the last operation: 13 means beginning, 15 means end, and 16 means both.
    ''' </summary>
    Private Erro As Integer
    Private NREG As Long
    Private text As String
    Private Comun As String
    Private Direc As String
    Private m_TableDir As String
    Private Const Sdate = "/"
    Private ExtensionDatos As String
    Private ExtensionClaves As String
    Private ExtensionTablas As String
    Private m_TableName As String
    Private m_TableDescripcion As String
    Private LockIt As Integer
    Private KeyLen() As Integer
    Private SavePosition As String
    Private MustRestorePosition As Boolean
    Private m_IsPrimaryIndex() As Integer
    Private DateWCero As Boolean
    Private JustOne As Boolean

    Private Const FOF_NOCONFIRMATION As Integer = &H10
    Private Const FO_DELETE = &H3
    Private Const FOF_ALLOWUNDO = &H40

    ''' <summary>
    ''' Both API declarations bind to the ANSI entry points, so strings are marshalled as ANSI text.
    ''' </summary>
    Private Declare Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationA" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer

    Private Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" (ByVal lpszPath As String, ByVal lpPrefixString As String, ByVal wUnique As Integer, ByVal lpTempFileName As String) As Integer

    Public Event Progress As ProgressEventHandler
    Private ErroIdx As Integer
    Private Key_File As Integer
    Private IdxErr As Integer
    Private IdxData As String
    Private NextPagePos As Integer
    Private InMemory As Boolean
    Private IdxFile As String
    Private bottom_node As Integer
    Private KEY_SIZE As Integer
    Private idx_file_name As String
    Private finum As Integer
    Private DelNregCounter As Integer
    Private Const PageSize As Integer = 1024
    Private mh As main_header
    Private ih As index_header
    Private CheckBottomRec As Boolean

    Private IdxTableDir As String

#End Region

    'Devuelve / Establece el número del primer registro visible en modo filtrado
    Public Property BookMark() As Long
        Get
            ' With a filter on, the bookmark is the record number under the filter cursor rather
            ' than NREG.
            If m_FilterOn Then
                Return Nregs(FilterCount)
            Else
                Return NREG
            End If
        End Get
        Set(ByVal Value As Long)
            If m_FilterOn Then
                Dim i As Long
                ' Linear scan in which the first matching slot becomes the cursor; if the number
                ' is not in the filtered list, FilterCount keeps its previous value.
                For i = 1 To UBound(Nregs)
                    If Nregs(i) = Value Then
                        FilterCount = i
                        Exit For
                    End If
                Next
                NREG = Value
            Else
                NREG = Value
            End If
            ' NREG ends equal to Value in both branches, so the filter cursor and the direct
            ' record number are set together.
            NREG = Value
        End Set
    End Property

    'Devuelve la longitud de un Campo
    Default Public ReadOnly Property FieldLength(ByVal Number As Integer) As Integer
        Get
            ' Because this is the default property, an expression such as file(3) gives the length
            ' of field 3.
            Return E(Number)
        End Get
    End Property

    'Devuelve la longitud del registro
    Public ReadOnly Property RecordLength() As Integer
        Get
            Return REGLEN
        End Get
    End Property

    'Devuelve / Establece el tipo de un Campo. Si se va a modificar esta longitud halla que actualizar después el status haciendo Status.Update()
    Public Property FieldType(ByVal Number As Integer) As Integer
        Get
            Return D(Number)
        End Get
        Set(ByVal Value As Integer)
            D(Number) = Value
        End Set
    End Property

    'Devuelve la suma de los campos filtrados
    Public Function sum(ByVal NField As String) As Double
        ' Without an active filter the function exits with its default result of 0.
        If m_FilterOn = False Then Exit Function
        Dim FieldNo As Integer
        FieldNo = GetFieldNo(NField)
        ' Resolves the name to a field number and hands the work to the numeric overload.
        Return sum(FieldNo)
    End Function

    'Devuelve la suma de los campos filtrados
    Public Function sum(ByVal FieldNo As Integer) As Double
        If m_FilterOn = False Then Exit Function
        Dim ST As Double
        Dim FL As Long
        Dim i As Long
        ' Slot 0 of Nregs is never read. For example, filtered records holding 2.5 and 4 in a
        ' Single field add up to 6.5.
        For i = 1 To UBound(Nregs)
            FL = Nregs(i)
            ' The type code picks the binary reader: 1 Short, 4 Long, 2 and 6 Single, and 3, 7 and
            ' 80 to 85 Double.
            Select Case D(FieldNo)
                Case 1  'Integer   1
                    ST += GetShort(FL, FieldNo)
                Case 4
                    ST += GetLong(FL, FieldNo)
                Case 2, 6    'Single Real
                    ST += GetSingle(FL, FieldNo)
                Case 3, 7, 80 To 85  'Double
                    ST += GetDouble(FL, FieldNo)
                Case Else
                    ' Other types are summed from their text through Val. Text that does not start
                    ' with a number adds 0.
                    ST += Val(GetField(FL, FieldNo, False))
            End Select
        Next
        Return ST
    End Function

    'Devuelve el campo que se utiliza para acceder al archivo
    Public ReadOnly Property GetKeyField(ByVal Key As Integer) As Integer
        Get
            Return t(Key)
        End Get
    End Property

    'Devuelve un valor correcto para probarlo contra esa llave
    Private Function CorrectType(ByRef KeyField As Integer, ByRef KeyValue As String) As String
        ' The text key is turned into the same binary form the field is stored in, using the same
        ' type-code grouping as sum. For numeric codes, text that cannot be converted makes CType
        ' raise an exception.
        Select Case D(KeyField)
            Case 1  'Integer   1
                Return MKI(CType(KeyValue, Short))
            Case 2, 6    'Single Real
                Return MKS(CType(KeyValue, Single))
            Case 3, 7, 80 To 85  'Double
                Return MKD(CType(KeyValue, Double))
            Case 4
                Return MKL(CType(KeyValue, Integer))
            Case Else
                Return KeyValue
        End Select
    End Function

    'Procesa un parámetro que pueda llevar (
    Private Function Doparens(ByVal Parametros As String) As ArrayList
        ' Parses text such as "X=1 AND (Y=2) OR Z=3". X=1 is handled with condition 0, Y=2 with
        ' the connector AND, and Z=3 with the three characters "OR ". Each piece is passed to
        ' FilterProcess together with the list built so far.
        Dim Aa As New ArrayList
        Dim Parameter As String = ""
        Dim Condition As Integer
        Parametros = Trim(Parametros)
        If Left(Parametros, 1) = "(" Then
            Parametros = Trim(Mid(Parametros, 2))
        Else
            ' When the text does not open with "(", the part before the first "(" is a plain term
            ' followed by a connector. Its last three characters give the connector, and cutting
            ' at the last space drops that connector from the term.
            Parameter = Trim(Left(Parametros, InStr(Parametros, "(") - 1))
            Condition = GetCondition(Right(Parameter, 3))
            Parameter = Trim(Left(Parameter, InStrRev(Parameter, " ")))
            Aa = FilterProcess(Parameter, Aa, 0)
            Parametros = Mid(Parametros, InStr(Parametros, "(") + 1)
        End If
        Dim lastpar As Integer
        Dim nextpar As Integer
        lastpar = InStr(Parametros, ")")
        While lastpar > 0
            Parameter = Mid(Parametros, 1, lastpar - 1)
            Aa = FilterProcess(Parameter, Aa, Condition)
            Parametros = Trim(Mid(Parametros, lastpar + 1))
            If Parametros = "" Then Exit While
            ' The first three characters after ")" name the connector for the next term.
            Condition = GetCondition(Left(Parametros, 3))
            nextpar = InStr(Parametros, "(")
            If nextpar > 0 Then
                Parametros = Trim(Mid(Parametros, nextpar + 1))
                lastpar = InStr(Parametros, ")")
                If lastpar = 0 Then
                    ' An opening "(" without a matching ")" stops parsing with error 50232.
                    Err.Raise(50232, , "Error en filtro: " & Parametros)
                End If
            Else
                Exit While
            End If
        End While
        If Len(Trim(Parametros)) > 0 Then
            ' After the last ")", the rest of the text is a connector plus a plain term, and Mid
            ' from position 4 skips the connector.
            Return FilterProcess(Trim(Mid(Parametros, 4)), Aa, Condition)
        Else
            Return Aa
        End If
    End Function


    'Indica cuando el archivo esta en firts
    Public ReadOnly Property Bof() As Boolean
        Get
            ' Any other code leaves the default False.
            If Erro = 13 Or Erro = 16 Then Return True
        End Get
    End Property

    'Indica cuando el archivo esta en last
    Public ReadOnly Property Eof() As Boolean
        Get
            If Erro = 15 Or Erro = 16 Then Return True
        End Get
    End Property

    'Devuelve el código de error de la ultima operación
    Public ReadOnly Property LastError() As Integer
        Get
            Return Erro
        End Get
    End Property

    'Devuelve o establece cual es el indice actual
    Public Property Index() As Integer
        Get
            Return m_index
        End Get
        Set(ByVal value As Integer)
            m_index = value
        End Set
    End Property

    'Devuelve el Key Value en el formato adecuado
    Private Sub FilterGetCondition(ByRef Parametros As String, ByRef KeyField As Integer, ByRef Condition As Integer, ByRef KeyValue As String)
        ' Condition codes: 1 >=, 2 <=, 3 =, 4 >, 5 <, 6 LIKE or pattern, 7 not equal, 10 {LIKE} on
        ' field 0. If no operator is found, the ByRef arguments keep what the caller passed in.
        Dim position As Integer
        If InStr(Parametros, " LIKE ") > 0 Then
            Condition = 6
            KeyField = GetFieldNo(Trim(Mid(Parametros, 1, InStr(Parametros, "LIKE") - 1)))
            KeyValue = CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "LIKE") + 4)))
        ElseIf InStr(Parametros, "{LIKE}") > 0 Then
            KeyField = 0
            KeyValue = CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "{LIKE}") + 6)))
            Condition = 10
        Else
            ' Two-character operators are tested before a single "=", ">" or "<", so that ">=" is
            ' not taken as "=" or ">".
            If InStr(Parametros, "=>") > 0 Or InStr(Parametros, ">=") > 0 Then
                Condition = 1
                position = FirstPos(Parametros, "=", ">")
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, position - 2)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, position + 2)))
            ElseIf InStr(Parametros, "=<") > 0 Or InStr(Parametros, "<=") > 0 Then
                Condition = 2
                position = FirstPos(Parametros, "=", "<")
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, position - 2)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, position + 2)))
            ElseIf InStr(Parametros, "=") > 0 Then
                Condition = 3
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, InStr(Parametros, "=") - 1)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "=") + 1)))
                ' An equality whose value holds "*" becomes a pattern match, and CleanCondition is
                ' applied only when the value is longer than the field.
                If InStr(KeyValue, "*") > 0 Then
                    Condition = 6
                    If KeyField <> -1 AndAlso Len(KeyValue) > CC(KeyField) Then 'Cuando KeyValue contien patron de comparacion
                        KeyValue = CleanCondition(KeyValue)
                    Else
                        KeyValue = Trim(KeyValue)
                    End If
                End If
            ElseIf InStr(Parametros, "<>") > 0 Or InStr(Parametros, "><") > 0 Then
                Condition = 7
                position = FirstPos(Parametros, ">", "<")
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, position - 2)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, position + 2)))
            ElseIf InStr(Parametros, ">") > 0 Then
                Condition = 4
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, InStr(Parametros, ">") - 1)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, ">") + 1)))
            ElseIf InStr(Parametros, "<") > 0 Then
                Condition = 5
                KeyField = GetFieldNo(Trim(Mid(Parametros, 1, InStr(Parametros, "<") - 1)))
                KeyValue = CleanApostrofes(Trim(Mid(Parametros, InStr(Parametros, "<") + 1)))
            End If
        End If

        ' When the field is unknown, the condition and the raw value are returned without any type
        ' conversion.
        If KeyField = -1 Then Exit Sub
        ' Numeric types go through Vax and type 5 through CorFecha, to its stored form. Type 62
        ' keeps the value exactly as written.
        Select Case D(KeyField)
            Case 1 To 4, 6, 80 To 89
                KeyValue = Vax(KeyValue)
            Case 5
                KeyValue = CorFecha(KeyValue)
            Case 62
                'NOTHING
            Case Else
                ' Text values are padded and then cut to the field width so that a short prefix
                ' compares against the full stored width. With a width of 5, "AB" becomes "AB"
                ' followed by three spaces, and longer values are truncated. Pattern conditions
                ' and field 0 keep their value unchanged.
                If KeyField <> 0 And Condition <> 6 Then
                    KeyValue &= Space(500) 'Para que compare bien cuando el usuario no ponga la cadena toda
                    KeyValue = KeyValue.Substring(0, (CC(KeyField)))
                End If
        End Select
    End Sub

End Class

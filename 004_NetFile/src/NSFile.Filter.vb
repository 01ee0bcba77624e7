'------------------------------------------------------------------------
'                           NSFILE
'
'24 oct 2000 - Error al buscar Indexados inexistentes sin desc.del campo
'              (Key 'Index' no es una key de ningûn índice).si no estaba
'              declarado el campo --> pone Key="" sin dar error
'              Ahora lo busca

Partial Public Class NSFile

    Private UsoDLLWithCNT As Boolean = False

    Private Structure SHFILEOPSTRUCT
        Dim hwnd As Integer
        Dim wFunc As Integer
        Dim pFrom As String
        Dim pTo As String
        Dim fFlags As Integer
        Dim fAnyOperationsAborted As Boolean
        Dim hNameMappings As Integer
        Dim lpszProgressTitle As String
    End Structure

    Private Absolute As Boolean = False
    'Shows the offset of each field0 to read or write while doing a filter

    Private Structure FilterData
        Dim Keyfield As Integer
        Dim Condition As Integer
        Dim KeyValue As String
        Dim IndexPos As Integer
    End Structure

    Public ReadOnly Property EditMode() As Integer
        Get
            Return M_EditMode
        End Get
    End Property

    '-------------------------------------------------------------------
    '===============================
    '===============================

    'Declarations to FilterOrProcess and DoParens
    Private C1(ClNum, ClNum \ 2) As Integer    'Key field
    Private C2(ClNum, ClNum \ 2) As Integer    'Valor inicial
    Private C3(ClNum, ClNum \ 2) As Integer    'Longitud


    Public Delegate Sub ProgressEventHandler(ByRef Percentage As Integer)

    Private m_index As Integer = 1

    'Variables used while either inserting or editing
    'a register
    Private index_size(ClNum) As Integer

    'Offset from the beginning of the block, of every index
    Private index_offset(ClNum) As Integer

    Private Structure main_header
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1)> _
        Public indexes As String
        Public page_size As Short
        Public nreg_counter As Integer
        Public del_nreg_counter As Integer
        Public del_page_offset As Integer
    End Structure

    Private Structure index_header
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1)> _
        Public index_lgth As String
        Public first_page As Integer
    End Structure

    Private page_data(7) As String

    Private MAX_IDXS_PER_PAGE(ClNum) As Integer

    'Node Positions of every index
    Private KeyOffsets(ClNum) As Integer
    Private node_pointer(ClNum) As Integer
    Private node_records(ClNum) As Integer


    Public Sub Delete(ByRef BookMark As Long)
        '
        Dim n As Long
        Dim rc As Integer
        Dim Marca As String
        'Alarmas para borrar todos
        If BookMark <> -1 Then
            '
            Call DEL(CInt(BookMark))
            '
        Else
            '
            If m_FilterOn Then
                '
                If UBound(Nregs) > 1000 Then
                    '
                    Marca = "ANULADO"
                    '
                    Try
                        '
                        Lock(Me.FI)
                        '
                        For n = UBound(Nregs) To 1 Step -1
                            '
                            rc = (Nregs(n) - 1) * Me.REGLEN + 1
                            FilePut(Me.FI, Marca, rc)
                            '
                        Next 'n
                        '
                        Unlock(Me.FI)
                        '
                        'Actualizar índices
                        Call Me.Rebuild()
                        '
                    Catch Exc As Exception
                        '
                        Err.Raise(Exc.ToString, , Exc.Message)
                        '
                    End Try
                    '
                Else
                    '
                    For n = UBound(Nregs) To 1 Step -1
                        Call Me.DEL(CInt(Nregs(n)))
                    Next n
                    '
                    m_FilterOn = False
                    'Seteo a 0 para que funcione el comando NextRecord
                    Me.NREG = 0
                    'Inicializo la matriz de punteros de registros filtrados
                    ReDim Me.Nregs(0)
                    '
                End If
                '
            End If
            '
        End If

    End Sub

    Private Sub ChangeKey(ByRef Field As Integer, ByRef NewValue As String)
        Dim tempvar(), OldKey, NewKey As String
        Dim t1, t2, cnt As Integer
        Dim TempNrec As Integer
        ReDim tempvar(TP)
        'Reads the register into memory to get the OldKey
        TempNrec = Me.NREG
        Me.GetJustKeys(TempNrec)
        For cnt = 1 To TP
            If M_IsIndex(cnt) Then tempvar(cnt) = CStr(c(cnt))
        Next
        tempvar(Field) = LSet(NewValue, Len(tempvar(Field)))
        For t2 = 1 To NuCla
            For t1 = 1 To CMCLAVEN(t2)
                If UCase(tempvar(C1(t2, t1))) <> UCase(CStr(c(C1(t2, t1)))) Then
                    OldKey = ""
                    NewKey = ""
                    For cnt = 1 To CMCLAVEN(t2)
                        OldKey = OldKey & Mid(tempvar(C1(t2, cnt)), C2(t2, cnt), C3(t2, cnt))
                        NewKey = NewKey & Mid(CStr(c(C1(t2, cnt))), C2(t2, cnt), C3(t2, cnt))
                    Next
                    Me.text = "R\" & t2 & "\" & TempNrec & "\" & Me.FI & "\" & NewKey & "\" & OldKey
                    Me.Fabsp()
                    If Erro <> 0 Then
                        Err.Raise(Erro, , "Error indexados " & Erro & " - " & Me.text & " - " & m_TableName)
                    End If
                    Exit For
                End If
            Next
        Next
    End Sub

    'Done!
    Private Function GetInsKeys(Optional ByRef Key As Integer = 0) As String
        'This FUNCTION generates an string with the key, and fills
        'the array of fields c()
        'expects from the fields variable a string with all fields
        'this function is extremely optimized. tested with half a milion
        'registers proved to be the best!
        '-----------------------------------------------------------------
        Dim Key1 As Integer = 0
        Dim Key2 As Integer = 0
        Dim tempvar As Integer = 0
        Dim CntField As Integer = 0

        GetInsKeys = ""
        '-------------------------------------------------------
        'This moves the desired fields into the array variables
        '-------------------------------------------------------
        For tempvar = 1 To TP

            If Not M_IsIndex(tempvar) Then GoTo NextItem

            Select Case D(tempvar)
            Case 5
                '----------------------------------------
                'Filling date fields
                '----------------------------------------
                Select Case Len(M_Fields(tempvar))
                Case 6
                    c(tempvar) = M_Fields(tempvar)
                Case 8
                    c(tempvar) = CFECHA(M_Fields(tempvar))
                Case 10
                    c(tempvar) = LFECHA(M_Fields(tempvar))
                Case Else
                    c(tempvar) = "000000"
                End Select
            Case Else
                c(tempvar) = LSet(M_Fields(tempvar), Len(c(tempvar)))
            End Select
NextItem:
        Next

        If Key <= ClNum Then
            '-----------------------------------------------
            'Generating the key
            '-----------------------------------------------
            If Key = 0 Then
                Key1 = 1
                Key2 = NuCla
            Else
                Key1 = Key
                Key2 = Key
            End If
            '-------------------------------------------------
            For tempvar = Key1 To Key2
                GetInsKeys = GetInsKeys & "\"
                For CntField = 1 To CMCLAVEN(tempvar)
                    GetInsKeys = GetInsKeys & Mid(CStr(c(C1(tempvar, CntField))), C2(tempvar, CntField), C3(tempvar, CntField))
                Next
            Next
        End If
    End Function

    'we use low level instructions, we do not use the LSET clause
    Private Sub PutIns(ByRef NNreg As Integer)
        Dim numrec As Integer
        Dim i As Integer
        Dim ErrCount As Integer
        Dim tempvar As Integer = 0

        i = 0 'Reset the index to the start of the record
        On Error GoTo L1
        numrec = (NNreg - 1) * REGLEN + 1
        'Seek in the record, to insert the field contents
        Seek(FI, numrec + i)
        For tempvar = 1 To TP
            Select Case D(tempvar)
            Case 1
                FilePut(FI, CShort(Val(M_Fields(tempvar))))
            Case 2, 6
                FilePut(FI, VariosIdx.cCSng(M_Fields(tempvar)))
            Case 3, 7, 80 To 85
                FilePut(FI, VariosIdx.cCDbl(M_Fields(tempvar)))
            Case 4
                FilePut(FI, CInt(Val(M_Fields(tempvar))))
            Case 5
                Select Case Len(Trim(M_Fields(tempvar)))
                Case 6
                    c(tempvar) = Trim(M_Fields(tempvar))
                Case 8
                    c(tempvar) = CFECHA(M_Fields(tempvar))
                Case 10
                    c(tempvar) = LFECHA(M_Fields(tempvar))
                Case Else
                    c(tempvar) = "000000"
                End Select
                FilePut(FI, c(tempvar), , False)
            Case 62
                PutMemo(NNreg, tempvar, M_Fields(tempvar))
            Case 21
                If Len(Trim(M_Fields(tempvar))) * 2 + 1 > E(tempvar) Then
                    Err.Raise(55555, , "Password demasiado grande")
                End If
                c(tempvar) = Left(Kripto(M_Fields(tempvar)) & Space(CC(tempvar)), CC(tempvar))
                FilePut(FI, c(tempvar), , False)
            Case 65
                ' An unset value is stored as the empty date-time.
                PutDateTime(NNreg, tempvar, If(M_Fields(tempvar) = "", Nothing, CDate(M_Fields(tempvar))))
            Case Else
                c(tempvar) = Left(M_Fields(tempvar) & _
                    Space(CC(tempvar)), CC(tempvar))
                FilePut(FI, c(tempvar), , False)
            End Select
            i = i + CC(tempvar)
            '
            If numrec + i <> Seek(Me.FI) Then
                '
                Stop
                '
            End If
            '
        Next
        Exit Sub
L1:
        ErrCount = ErrCount + 1
        If ErrCount > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        Resume
    End Sub

    Private Function GetJustKeys(ByRef NNreg As Integer) As String
        Dim numrec As Integer
        Dim Read1 As String
        Dim cnt As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim KeyString As String = ""
        'Leer registro en memoria
        On Error GoTo L1
        If NNreg < 1 Then
            GetJustKeys = Nothing
            Exit Function
        End If
        numrec = (NNreg - 1) * REGLEN + 1
        Read1 = Space(REGLEN)
        FileGet(FI, Read1, numrec)
        For cnt = 1 To TP
            If M_IsIndex(cnt) Then
                c(cnt) = Mid(Read1, O(cnt) + 1, CC(cnt))
            End If
        Next
        For cnt = 1 To NuCla
            KeyString = KeyString & "\"
            For t2 = 1 To CMCLAVEN(cnt)
                KeyString = KeyString & Mid(CStr(c(C1(cnt, t2))), C2(cnt, t2), C3(cnt, t2))
            Next

        Next
        GetJustKeys = KeyString
L0:
        Exit Function
L1:
        t1 = t1 + 1
        If t1 > 500 Then
            Err.Raise(50224, , Err.Description)
        End If
        If t1 > 501 Then Resume L0
        Resume
    End Function


    Public Function Filter(ByVal Parameters As String, Optional ByVal StartPos As Integer = 0, Optional ByVal MaxRecords As Integer = 2000000000) As Boolean
        Dim Registros As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim Filtrados As System.Collections.ArrayList = New System.Collections.ArrayList
        Dim ReturnCode As Integer
        Erro = 0
        M_EditMode = [Global].MEditMode.adEditNone
        If LCase(Trim(Parameters)) = "enlacedbcontanet=true" Then
            UsoDLLWithCNT = True
            Parameters = ""
        End If
        'Desfiltramos
        If Parameters = "" Then
            Me.NREG = 0
            m_FilterOn = False
            ReDim Me.M_Fields(Me.TP)
            LockFile(False)

            'Filtra
            'Parametro con condiciones de ordenamiento
        Else
            Dim EsFiltroClave As Boolean = False
            Parameters = UCase(Parameters)
            'En Parameters está la condición de filtrado
            'El procedimiento devuelve en Nregs la cantidad de registros
            'filtrados. Si no devuelve nada, signigica que no hay
            '
            If Left(Parameters, 1) = "\" Then
                'Borrar Punteros de Memoria

                Me.NREG = 0
                ReDim Me.Nregs(0)
                m_FilterOn = False 'Para poder borrar los punteros
                ReDim Me.M_Fields(Me.TP)
                EsFiltroClave = True
                Filtrados = FilterOrProcess(Parameters, Registros, "")
                'necesario para las llamadas a FilterProcess en siguientes ciclos
                m_FilterOn = True
            End If
            If Not EsFiltroClave Then
                If Left(Parameters, 3) = "ABS" Then
                    'AbsolutePosition
                    Absolute = True
                    'Uso la misma variable
                    Parameters = Left(Parameters, Len(Parameters) - 1)
                    Parameters = Mid(Parameters, 5)
                End If
                If HasParens(Parameters) = True Then
                    Filtrados = DoParens(Parameters)
                    m_FilterOn = True
                Else
                    Filtrados = FilterProcess(Parameters, Registros, ReturnCode)
                    m_FilterOn = True
                End If
            End If
            ' The first StartPos matches are skipped and at most MaxRecords of the rest are kept.
            StartPos = Math.Min(StartPos, Filtrados.Count)
            Filtrados = Filtrados.GetRange(StartPos, Math.Min(MaxRecords, Filtrados.Count - StartPos))
            Dim intvar As Long
            Dim t1 As Object
            intvar = 0
            'Estableciendo el vector que almacenara las posiciones
            ReDim Me.Nregs(Filtrados.Count)
            For Each t1 In Filtrados
                intvar = intvar + 1
                Me.Nregs(CInt(intvar)) = t1
            Next
            'Testing for data in the vector of positions

            If Filtrados.Count > 0 Then
                Me.NREG = Me.Nregs(1)
                'Inicializo el puntero de filtrados
                Me.FilterCount = 1
            Else
                'Estableciendo variables internas de uso del lenguaje del punto de control
                Me.NREG = 0
                Me.Erro = 16
            End If
            Absolute = False
        End If
    End Function

    Private Function GetFieldNo(ByRef FieldN As String) As Integer
        Dim counter As Integer
        Dim tempvar As Integer
        tempvar = 0
        If FieldN = "*" Then
            GetFieldNo = 0
            tempvar = 1
        Else
            If FieldN = "*+" Then
                GetFieldNo = -1
                tempvar = 1
            Else
                If Not IsNumeric(FieldN) Then
                    FieldN = UCase(FieldN)
                    For counter = 1 To TP
                        If FieldN = FieldNames(counter) Then
                            GetFieldNo = counter
                            tempvar = 1
                            Exit For
                        End If
                    Next
                    'Si FieldN no existe, busca por todos los campos desarrollados
                    If tempvar = 0 Then GetFieldNo = 0 : tempvar = 1
                Else
                    If CDbl(FieldN) < 1 Or CDbl(FieldN) > Me.TP Then
                    Else
                        tempvar = 1
                        GetFieldNo = CInt(FieldN)
                    End If
                End If
            End If
        End If
        If tempvar = 0 Then
            Err.Raise(50234, , "Campo " & FieldN & " no existe")
        End If
    End Function

    Public Function HasParens(ByVal TempVar As String) As Boolean
        Dim Anterior As String
        Dim Enlace As String
        If InStr(TempVar, "(") = 0 Then Exit Function
        If InStr(TempVar, ")") = 0 Then Exit Function
        If Left(Trim(TempVar), 1) = "(" Then Return True
        Anterior = Trim(Left(TempVar, InStr(3, TempVar, "(") - 1))
        Enlace = Right(Anterior, 3)
        If Right(Trim(Enlace), 3) = "AND" Then
            GoTo ContinueTesting
        End If
        If Right(Trim(Enlace), 2) = "OR" Then
            GoTo ContinueTesting
        End If
        'There is parens, but it is not at the beginning of the line
        Exit Function
ContinueTesting:
        Return True
    End Function

    Public Function Kripto(ByVal Texto As String) As String
        Dim tempvar As Integer
        Dim ascii As Integer
        Dim NumRnd As Integer
        Dim numvar As Integer
        Dim Duplicator As Boolean = False
        '__________________________________
        Dim TableRnd(,) As Integer
        Dim TmpRnd() As Byte
        Dim KeyLetra As String
        Dim ordered1, ordered2 As String
        Texto = Trim(Texto)
        ReDim TableRnd(Len(Texto), 1)
        ReDim TmpRnd(1)
        TmpRnd = GetRnd(1)
        KeyLetra = GetLetter(TmpRnd(1))
        If TmpRnd(1) Mod 2 = 0 Then Duplicator = True
        ReDim TmpRnd(Len(Texto))
        TmpRnd = GetRnd(Len(Texto))
        For tempvar = 1 To Len(Texto)
            ascii = GetAscVal(Mid(Texto, tempvar, 1))
            Do
                NumRnd = TmpRnd(tempvar)
                numvar = ascii + NumRnd + tempvar
                If numvar < 124 Then Exit Do
                TmpRnd(tempvar) = GetRnd(1)(1)
            Loop
            If numvar > 62 Then numvar = numvar - 62
            TableRnd(tempvar, 1) = NumRnd
            TableRnd(tempvar, 0) = numvar
        Next
        ordered1 = ""
        ordered2 = ""
        For tempvar = 1 To Len(Texto)
            Duplicator = Not Duplicator
            Select Case Duplicator
            Case True
                ordered1 = ordered1 & GetLetter(TableRnd(tempvar, 0))
                ordered2 = GetLetter(TableRnd(tempvar, 1)) & ordered2
            Case False
                ordered1 = ordered1 & GetLetter(TableRnd(tempvar, 1))
                ordered2 = GetLetter(TableRnd(tempvar, 0)) & ordered2
            End Select
        Next
        Return ordered2 & KeyLetra & ordered1
    End Function

    Public Function GetRnd(ByVal bytes As Integer) As Byte()
        Dim tempvar As Integer
        Dim Used As Integer
        Dim TempStr() As Byte
        ReDim TempStr(bytes)
        Dim ByteArray(1000) As Byte
        Dim rndnum As New System.Security.Cryptography.RNGCryptoServiceProvider
        If bytes < 1 Then Return TempStr
Verif:
        rndnum.GetBytes(ByteArray)
        'Start at 1, as position 0 is for the key letter
        For tempvar = 1 To 1000
            If ByteArray(tempvar) >= 1 AndAlso ByteArray(tempvar) <= 62 Then
                Used = Used + 1
                TempStr(Used) = ByteArray(tempvar)
                If Used = bytes Then
                    Exit For
                End If
            End If
        Next
        If Used <> bytes Then GoTo Verif
        Return TempStr
    End Function


    ''' <summary>
    ''' Genera letras y números ASCII
    ''' </summary>
    Private Function GetLetter(ByRef AscVal As Integer) As String
        Dim retval As Integer
        If AscVal >= 1 AndAlso AscVal <= 10 Then
            'This must represent numbers
            retval = AscVal + 47
        ElseIf AscVal >= 11 AndAlso AscVal <= 36 Then
            'This must represent CAPS
            retval = AscVal + 54
        ElseIf AscVal >= 37 AndAlso AscVal <= 62 Then
            retval = AscVal + 60
        End If
        Return Chr(retval)
    End Function


    ''' <summary>
    ''' Retorna el valor numérico de un caracter numérico o alfabético
    ''' </summary>
    Private Function GetAscVal(ByRef Letra As String) As Integer

        Dim AscVal As Integer
        Dim retval As Integer
        AscVal = Asc(Letra)
        Select Case AscVal
            Case 48 To 57
                'Numbers
                retval = AscVal - 47
            Case 65 To 90
                'CAPS
                retval = AscVal - 54
            Case 97 To 122
                'LOW
                retval = AscVal - 60
            Case Else
                Err.Raise(0, , Letra & "  not valid")
        End Select
        Return retval
    End Function


    Private Function UnKripto(ByVal Texto As String) As String
        Dim tempvar As Integer
        Dim NumLen As Integer
        Dim Letra As Integer
        Dim Strpart1, Strpart2 As String
        Dim TableRnd(,) As Integer
        Dim KeyLetra As String
        Dim Duplicator As Boolean = False
        If Len(Trim(Texto)) = 0 Then
            Return Nothing
        End If
        '__________________________________
        If Asc(Texto) = 0 Then Return Nothing
        'Extract the key
        NumLen = Len(Texto) \ 2
        KeyLetra = Mid(Texto, NumLen + 1, 1)
        Strpart1 = Left(Texto, NumLen)
        Strpart2 = Mid(Texto, NumLen + 2)
        If GetAscVal(KeyLetra) Mod 2 = 0 Then Duplicator = True
        ReDim TableRnd(NumLen, 1)
        For tempvar = 1 To NumLen
            Duplicator = Not Duplicator
            Select Case Duplicator
                Case True
                    TableRnd(tempvar, 0) = GetAscVal(Mid(Strpart2, tempvar, 1))
                    TableRnd(tempvar, 1) = GetAscVal((Mid(Strpart1, NumLen - (tempvar - 1))))
                Case False
                    TableRnd(tempvar, 1) = GetAscVal(Mid(Strpart2, tempvar, 1))
                    TableRnd(tempvar, 0) = GetAscVal((Mid(Strpart1, NumLen - (tempvar - 1))))
            End Select
        Next
        For tempvar = 1 To NumLen
            Letra = TableRnd(tempvar, 0) - TableRnd(tempvar, 1) - tempvar
            If Letra < 1 Then Letra = Letra + 62
            UnKripto = UnKripto & GetLetter(Letra)
        Next
    End Function

    'La siguiente FUNCion se encarga de buscar los datos pertinentes
    'para cada clave, y de la evaluación de la condición.
    'Si la condición no se cumple, la FUNCion GO_TASK se encarga de
    'buscar el valor siguiente.
    'Operadores: >  >=  <=  <>

    'Variables utilizadas para
    'No cambiar los nombres configurados
    'Corrija el != por =
    'Verifique la correcta sintasix de los comandos windows
    'Verifique si el tipo de campo se corresponde con el positional
    'dano en el archivo.

    'Reemplaza parte del filtro condicional con el valor de otro
    'campo del mismo registro
    'Devuelve la cantidad de registros que cumplen la condición

    Private Function GetFilterData(ByVal Params() As String, ByVal MainKeyField As Integer) As FilterData()
        'Llenar estructura para cada campo
        'Obtener datos de cada campo
        'Para cada campo guardo el número de clave, la condición de filtraje,
        'el valor y la posición dentro de la clave (el número de índice
        Dim Data(UBound(Params) + 1) As FilterData
        Dim tempvar, tempkey2, tempcond As Integer
        Dim tempvalue As String = ""
        For tempvar = 0 To UBound(Params)
            FilterGetCondition(Params(tempvar), tempkey2, tempcond, tempvalue)
            Data(tempvar + 1).Condition = tempcond
            Data(tempvar + 1).Keyfield = tempkey2
            Data(tempvar + 1).KeyValue = tempvalue
            'Obtener número de clave
            If M_IsIndex(tempkey2) Then
                If tempkey2 = C1(m_IsPrimaryIndex(MainKeyField), tempvar + 2) Then
                    Data(tempvar + 1).IndexPos = -1
                End If
            End If
        Next
        Return Data
    End Function

    Private Function HayNumeric(ByVal FD() As FilterData) As Boolean
        Dim tempvar As Integer
        'Creo que tiene que buscar si hay campos numericos
        'para saber si establece key por posición o string
        For tempvar = 0 To UBound(FD)
            Select Case D(FD(tempvar).Keyfield)
                Case 1, 2, 3, 4, 6, 7, 80 To 89, 62
                    HayNumeric = True
            End Select
        Next
    End Function


    Public Sub LockFile(ByVal OptionLock As Boolean)
        If OptionLock Then
            Lock(Me.FI)
        End If
        On Error Resume Next
        If OptionLock = False Then
            Unlock(Me.FI)
        End If
    End Sub
    Private Function MergeNNregs(ByVal Nregs1 As System.Collections.ArrayList, ByVal Nregs2 As System.Collections.ArrayList) As System.Collections.ArrayList
        'nregs1 es la posiciones creadas por el filtro
        'nregs2 son las posiciones filtradas

        Dim ManyNregs As New System.Collections.ArrayList
        'Acumulador
        Dim counter As Long
        Dim ZST2() As Long
        Dim tmpvariant As Object

        'Ordenar Nregs2
        ReDim ZST2(0 To Nregs2.Count)
        For Each tmpvariant In Nregs2
            counter = counter + 1
            ZST2(CInt(counter)) = CInt(tmpvariant)
        Next tmpvariant

        ZST2 = NQSort.SortLong(ZST2)
        counter = 1

        For Each tmpvariant In Nregs1
            'Si ha agotado el comparados, grabar la posición actual en el registro
            If counter <= UBound(ZST2) Then
                If CInt(tmpvariant) < ZST2(CInt(counter)) Then
                    'We are still behind our comparer
                    ManyNregs.Add(tmpvariant)
                ElseIf CInt(tmpvariant) = ZST2(CInt(counter)) Then
                    'we found a comparer record
                    ManyNregs.Add(tmpvariant)
                    counter = counter + 1
                Else
                    'we past the comparer record, look for it
                    Do While ZST2(CInt(counter)) < CInt(tmpvariant)
                        ManyNregs.Add((ZST2(CInt(counter))))
                        counter = counter + 1
                        If (counter > UBound(ZST2)) Then
                            Exit Do
                        End If
                    Loop
                    ManyNregs.Add(tmpvariant)
                    'The element may have already dissapeared
                    If (counter <= UBound(ZST2)) Then
                        If CInt(tmpvariant) = ZST2(CInt(counter)) Then
                            'we found a comparer record
                            counter = counter + 1
                        End If
                    End If
                End If
            Else
                ManyNregs.Add(tmpvariant)
            End If
        Next tmpvariant
        'Putting all the rest of the Nregs2 elements


        Do While counter <= UBound(ZST2)
            ManyNregs.Add(ZST2(CInt(counter)))
            counter = counter + 1
        Loop

        Return ManyNregs
    End Function


    Public Enum SeekEnum As Integer
        adseekfirsteq = 1
        adSeekLastEQ = 2
        adSeekAfterEQ = 4
        adSeekAfter = 8
        adSeekBeforeEQ = 16
        adSeekBefore = 32
    End Enum

End Class

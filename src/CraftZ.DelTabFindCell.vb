Partial Public Class CraftZ

    ''' <summary>
    ''' Removes entry Select_ from the list file of record Cell_ in a list column and writes the
    ''' lowered count back into the record. Returns "ok" or a text starting with "error:".
    ''' </summary>
    Public Function DelTab(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer, ByRef Select_ As Integer) As String
        'Удаляет строку из таблици                                               ...\BASE\tab_X_#
        'DelTab(NameTab_,Tab_,Cell_,Select_)                                     ByVal NameTab_ As String, ByVal Tab_ As Integer, ByVal Cell_ As Integer, ByVal Select_ As Integer
        On Error GoTo Err_
        Dim CodePass, RowCount, Path, _2, _3, b, LogBB, b_, Xx As String
        Dim Resor, StepP, Cout_, TableID, StepL, X As Integer
        Dim A As Long
        Dim s As String = "error: Ошибка при удалении записи списка !"
        'CHEK-FILE C.A.P.W
        If Resors = "#not#" Or Resors = "" Then DelTab = "error: База данных не загружена !" : Exit Function
        If Dir$(Resors & "\config.dat") = "" And Hex(Asc(Mid$(Test_, 1, 1)) + Asc(Mid$(Test_, 3, 1)) + Asc(Mid$(Test_, 5, 1))) = 128 Then DelTab = "error: База данных не найдена !" : Exit Function
        'Что бы работало в сетях и безопасное извленечие обекта
        Resor = FreeFile()
        FileOpen(Resor, Resors & "\config.dat", OpenMode.Random, , , 300)
        CodePass = "" : FileGet(Resor, CodePass, 8, False) : Pcode(CodePass) : CodePass = UTA
        LogBB = Now   '() << [LOG]
        FilePut(Resor, LogBB, 3)
        RowCount = "" : FileGet(Resor, RowCount, 9, False) : Pcode(RowCount) : RowCount = UTA
        FileClose(Resor)

        If CLng(RowCount) < Cell_ Then
            'Не действительная запись запись !
            b = "error: Нет такой строки" : FileClose(Resor) : Return b
        End If
        'Find
        'Находим таблицу
        If NameTab_ <> "" Then
            For X = 1 To 195
                If Tabel_(X, 1) = NameTab_ Then TableID = X : Exit For
                If Tabel_(X, 1) = "" Then DelTab = "error: Таблица не найдена !" : Exit Function
            Next
        Else
            If Tabel_(Tab_, 1) <> "" Then
                TableID = Tab_
            Else
                DelTab = "error: Такой таблици не существует !" : Exit Function
            End If
        End If

        If Cell_ = 0 Then 'АНАЛИЗ УЧЕТВЕРТЫЙ
            DelTab = "error: Нет такой строки !"
            Exit Function
        End If

        FileOpen(Resor, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        _2 = ""
        FileGet(Resor, _2, Cell_)
        _2 = Cript(CodePass, _2, 0)
        b_ = _2
        StepP = 1
        _3 = ""
        If b_ = "" Then DelTab = "error: Строка пуста !" : FileClose(Resor) : Exit Function
        'Разбор однородной и не однородной строки 1
        For X = 1 To TableID
            If Tabel_(X, 1) = "" Then Xx = "#error#" : Exit For
            If Tabel_(X, 2) = "cur" Then
                StepL = 11
            ElseIf Tabel_(X, 2) = "lng" Then
                StepL = 8
            ElseIf Tabel_(X, 2) = "bol" Then
                StepL = 1
            ElseIf Tabel_(X, 2) = "fl" Or Tabel_(X, 2) = "fil" Then
                StepL = 8
            ElseIf Tabel_(X, 2) = "memo" Then
                ' Cout_ is the record length of that column's list file. Because the loop stops at
                ' TableID and TableID must be a list type, the value left over is the one for
                ' TableID.
                Cout_ = 1010
                StepL = 9
            ElseIf Tabel_(X, 2) = "text" Then
                Cout_ = 310
                StepL = 9
            ElseIf Tabel_(X, 2) = "num" Then
                Cout_ = 18
                StepL = 9
            ElseIf Tabel_(X, 2) = "label" Then
                Cout_ = 110
                StepL = 9
            Else
                StepL = CInt(Tabel_(X, 2))
            End If
            Xx = Mid$(b_, StepP, StepL)
            StepP = StepP + StepL
        Next
        FileClose(Resor)
        ' Only list columns keep a count in the record. Other types are turned away here.
        If Tabel_(TableID, 2) = "label" Or Tabel_(TableID, 2) = "num" Or Tabel_(TableID, 2) = "text" Or Tabel_(TableID, 2) = "memo" Then
            ' A leading Chr(17) is removed before trailing padding is trimmed, so the count can be
            ' read as a number.
            If Asc(Left(Xx, 1)) = "17" Then Xx = Replace(Xx, Chr(17), "")
            Xx = RTrim(Xx)
        Else : Return "error: Нет многомерного списка используете команду DelCell" : End If

        ' Odner Pfad zur Kopie
        Path = Resors & "\tab_" & TableID & "_" & Cell_
        Xx = type_LOG(Xx)

        ' A is the new count, written into the record further down.
        A = CInt(Xx) - 1 'With String

        ' Select_ must lie between 1 and the current count.
        If CInt(Xx) < Select_ Or Select_ = 0 Or CDbl(Xx) = 0 Then b = "error: Такая строка отсутствует" : Return b
        'Что бы работало в сетях и безопасное извленечие обекта
        FileOpen(Resor, Path, OpenMode.Random, , , Cout_)
        Xx = Replace(Xx, ",00", "")
        ' Deletion does not keep order. The last entry is copied into slot Select_, then the last
        ' slot is cleared. With a count of 5 and Select_ 2, entry 5 moves to slot 2, slot 5 is
        ' emptied, and the count becomes 4. When removing the only entry or the last one, only the
        ' clearing step runs.
        If Xx = "1" Or CInt(Xx) = Select_ Then
YYYY:       _2 = ""
            FilePut(Resor, _2, CInt(Xx))
        Else
            FileGet(Resor, _2, CInt(Xx))
            FilePut(Resor, _2, Select_)
            GoTo YYYY
        End If
        '---------------------------------------------------------------------------------------
        'Data Temp
        FileClose(Resor)
        '---------------------------------------------------------------------------------------
        s = "error: Стандарная функция edti работает некоректо"
        FileOpen(Resor, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        FileGet(Resor, _2, Cell_)
        _3 = _2
        StepP = 1
        b_ = ""
        _3 = Cript(CodePass, _3, 0)
        'TableID  Tab_ 
        'Разбор однородной и не однородной строки 1
        For X = 1 To 195
            If Tabel_(X, 1) = "" Then Exit For
            If Tabel_(X, 2) = "cur" Then
                StepL = 11
            ElseIf Tabel_(X, 2) = "lng" Then
                StepL = 8
            ElseIf Tabel_(X, 2) = "bol" Then
                StepL = 1
            ElseIf Tabel_(X, 2) = "fl" Or Tabel_(X, 2) = "fil" Then
                StepL = 8
            ElseIf Tabel_(X, 2) = "memo" Then
                Cout_ = 1010
                StepL = 9
            ElseIf Tabel_(X, 2) = "text" Then
                Cout_ = 310
                StepL = 9
            ElseIf Tabel_(X, 2) = "num" Then
                Cout_ = 18
                StepL = 9
            ElseIf Tabel_(X, 2) = "label" Then
                Cout_ = 110
                StepL = 9
            Else
                StepL = CInt(Tabel_(X, 2))
            End If
            '****************

            Xx = Mid$(_3, StepP, StepL)
            StepP = StepP + StepL
            If TableID = X Then 'This StringFF
                Xx = CStr(A)
            End If
            Xx = Opt_Cell(Xx, CInt(StepL))
            b_ = b_ & Xx
            '****************
        Next
        '------------------------------------------------------------
        b_ = Cript(CodePass, b_, 1)
        FilePut(Resor, b_, Cell_)

        '**
        FileClose(Resor)
        Return "ok"
        'Err on Sub or Function
Err_:   FileClose(Resor)
        ' A message box is shown only when msg is set. The text is returned either way.
        If msg Then MsgBox(s, MsgBoxStyle.Critical, "Ошибка")
        Return s
    End Function


    ''' <summary>
    ''' Returns the number of the first record after Step_ whose column contains Find, ignoring
    ''' case. Returns 0 when nothing is found and -1 on error. Passing a previous hit as Step_
    ''' continues the search after it.
    ''' </summary>
    Public Function FindCell(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Find As String, Optional ByVal Step_ As Integer = 0) As Integer
        '..\Sistem\db.dat
        'FindCell(Nametab,tab_,find,step)                              NameTab_ As String,ByVal Tab_ As Integer,ByVal Find As String, Optional Step_ As Integer=0 
        On Error GoTo Err_
        Dim CodePass, RowCount, _1, _2 As String
        Dim i, i2, Resor, TableID, X, Y, Pos, Cell_ As Integer
        ' Find is ByRef, so the caller's variable is lowercased as well.
        Find = StrConv(Find, vbLowerCase)
        'CHEK-FILE C.A.P.W
        If Resors = "#not#" Or Resors = "" Then Return -1 'error В своем проге

        If Dir$(Resors & "\config.dat") = "" And Hex(Asc(Mid$(Test_, 1, 1)) + Asc(Mid$(Test_, 3, 1)) + Asc(Mid$(Test_, 5, 1))) = 128 Then Return -1 'Обработка ошибок в своем проге

        '--------------------------------------------------------
        RowCount = ""
        '------------------------------------------------------------------------------------------------------------------

        Resor = FreeFile()
        FileOpen(Resor, Resors & "\config.dat", OpenMode.Random, , , 300)
        FilePut(Resor, CStr(Now), 4) '() << [LOG]
        CodePass = "" : FileGet(Resor, CodePass, 8, False) : Pcode(CodePass) : CodePass = UTA
        FileGet(Resor, RowCount, 9, False) : Pcode(RowCount) : RowCount = UTA
        FileClose(Resor)

        If CInt(RowCount) < Cell_ Then Return -1 'Нет строки 

        'Точки входа ТАБЛИЦЫ
        'Find
        'Ализ ПЕРВЫЙ
        If NameTab_ <> "" Then
            For X = 1 To 195
                If Tabel_(X, 1) = NameTab_ Then TableID = X : Exit For
                If Tabel_(X, 1) = "" Then Return -1 'Обработка ошибок в своем проге
            Next
        Else
            If Tabel_(Tab_, 1) <> "" Then
                TableID = Tab_
            Else
                Return -1 'Обработка ошибок в своем проге
            End If
        End If
        ' Together with the next line, every named type returns -1. Only columns whose type is a
        ' plain numeric width get past these checks.
        If Tabel_(TableID, 2) = "cur" Or Tabel_(TableID, 2) = "lng" Or Tabel_(TableID, 2) = "bol" Or Tabel_(TableID, 2) = "fl" Or Tabel_(TableID, 2) = "fil" Then Return -1 ' Это Линейный тип
        If Tabel_(TableID, 2) = "memo" Or Tabel_(TableID, 2) = "text" Or Tabel_(TableID, 2) = "num" Or Tabel_(TableID, 2) = "label" Then Return -1 ' Это многомерный список
        If Dir$(Resors & "\db.dat") = "" Then Return -1      'en              db_A_B
        FileOpen(Resor, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        i = Step_
        Do
            i = i + 1
            _1 = ""
            FileGet(Resor, _1, i)
            ' The first empty record ends the scan with 0.
            If _1 = "" Then Y = "0" : Exit Do
            _1 = Cript(CodePass, _1, 0)
            i2 = 0
            Pos = 1
            ' Pos becomes 1 plus the widths of the columns before TableID. With lng, bol ahead of
            ' column 3, it is 1+8+1 = 10.
            While True
                i2 = i2 + 1
                If i2 = TableID Or TableID = 0 Then Exit While
                _2 = Tabel_(i2, 2)
                If _2 = "cur" Then
                    _2 = "11"
                ElseIf _2 = "lng" Then
                    _2 = "8"
                ElseIf _2 = "bol" Then
                    _2 = "1"
                ElseIf _2 = "fil" Or _2 = "fl" Then
                    _2 = "8"
                ElseIf _2 = "memo" Or _2 = "text" Or _2 = "num" Or _2 = "label" Then
                    _2 = "9"
                Else
                    _2 = CInt(_2)
                End If
                Pos = Pos + CInt(_2)
            End While
            ' The slice width is read as a number from the column type, which the checks above
            ' ensure is numeric.
            _1 = RTrim(Mid$(_1, Pos, CInt(Tabel_(i2, 2))))
            If InStr(StrConv(_1, vbLowerCase), Find) = 0 Then Continue Do
            Y = i
            Exit Do
        Loop
        FileClose(Resor)
        Return Y
        'Err on Sub or Function
Err_:   FileClose(Resor)
        Return -1 'Обработка ошибок в своем проге
    End Function

    ''' <summary>
    ''' Like FindCell, but the trimmed field must equal Find exactly, ignoring case. The scan stops
    ''' after the last row counted in record 9, not at an empty record.
    ''' </summary>
    Public Function FindCellIT(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Find As String, Optional ByVal Step_ As Integer = 0) As Integer
        '..\Sistem\db.dat
        'FindCell(Nametab,tab_,find,step)                              NameTab_ As String,ByVal Tab_ As Integer,ByVal Find As String, Optional Step_ As Integer=0 
        On Error GoTo Err_
        Dim CodePass, RowCount, _1, _2 As String
        Dim i, i2, Resor, TableID, i3, X, Y, Pos, Cell_ As Integer
        Find = StrConv(Find, vbLowerCase)
        'CHEK-FILE C.A.P.W
        If Resors = "#not#" Or Resors = "" Then Return -1 'error В своем проге

        If Dir$(Resors & "\config.dat") = "" And Hex(Asc(Mid$(Test_, 1, 1)) + Asc(Mid$(Test_, 3, 1)) + Asc(Mid$(Test_, 5, 1))) = 128 Then Return -1 'Обработка ошибок в своем проге
        '------------------------------------------------------------------------------------------------------------------
        Resor = FreeFile()
        FileOpen(Resor, Resors & "\config.dat", OpenMode.Random, , , 300)
        FilePut(Resor, CStr(Now), 4) '() << [LOG]
        CodePass = "" : FileGet(Resor, CodePass, 8, False) : Pcode(CodePass) : CodePass = UTA
        RowCount = "" : FileGet(Resor, RowCount, 9, False) : Pcode(RowCount) : RowCount = UTA
        FileClose(Resor)

        If CInt(RowCount) < Cell_ Then Return -1 'Нет строки 

        'Точки входа ТАБЛИЦЫ
        'Find
        'Ализ ПЕРВЫЙ
        If NameTab_ <> "" Then
            For X = 1 To 195
                If Tabel_(X, 1) = NameTab_ Then TableID = X : Exit For
                If Tabel_(X, 1) = "" Then Return -1 'Обработка ошибок в своем проге
            Next
        Else
            If Tabel_(Tab_, 1) <> "" Then
                TableID = Tab_
            Else
                Return -1 'Обработка ошибок в своем проге
            End If
        End If
        If Tabel_(TableID, 2) = "cur" Or Tabel_(TableID, 2) = "lng" Or Tabel_(TableID, 2) = "bol" Or Tabel_(TableID, 2) = "fl" Or Tabel_(TableID, 2) = "fil" Then Return -1 ' Это Линейный тип
        If Tabel_(TableID, 2) = "memo" Or Tabel_(TableID, 2) = "text" Or Tabel_(TableID, 2) = "num" Or Tabel_(TableID, 2) = "label" Then Return -1 ' Это многомерный список
        If Dir$(Resors & "\db.dat") = "" Then Return -1      'en              db_A_B
        FileOpen(Resor, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        i = Step_
        ' i3 is one past the last record. With RowCount 40, records Step_+1 to 40 are checked, and
        ' 0 is returned when none of them match.
        i3 = CInt(RowCount)
        i3 = i3 + 1
        Do
            i = i + 1
            If i = i3 Then Y = "0" : Exit Do
            _1 = ""
            FileGet(Resor, _1, i)
            '-------------
            _1 = Cript(CodePass, _1, 0)
            i2 = 0
            Pos = 1
            While True
                i2 = i2 + 1
                If i2 = TableID Or TableID = 0 Then Exit While
                _2 = Tabel_(i2, 2)
                If _2 = "cur" Then
                    _2 = "11"
                ElseIf _2 = "lng" Then
                    _2 = "8"
                ElseIf _2 = "bol" Then
                    _2 = "1"
                ElseIf _2 = "fil" Or _2 = "fl" Then
                    _2 = "8"
                ElseIf _2 = "memo" Or _2 = "text" Or _2 = "num" Or _2 = "label" Then
                    _2 = "9"
                Else
                    _2 = CInt(_2)
                End If
                Pos = Pos + CInt(_2)
            End While
            _1 = RTrim(Mid$(_1, Pos, CInt(Tabel_(i2, 2))))
            _1 = StrConv(_1, vbLowerCase)
            '---------------
            RowCount = 0
            If _1 = Find Then Y = i : Exit Do
        Loop
        FileClose(Resor)
        Return Y
        'Err on Sub or Function
Err_:   FileClose(Resor)
        Return -1 'Обработка ошибок в своем проге
    End Function
End Class

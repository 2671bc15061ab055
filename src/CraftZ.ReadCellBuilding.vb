Partial Public Class CraftZ
    Public Function ReadCell(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer) As String
        Dim org As Integer
        Dim Row_ As String
        Dim CodePass As String
        Dim qqq As Integer
        Dim FilePath As String
        Dim qqqcell As Integer
        Dim qqqtempy As String
        Dim Field_ As String
        Dim MassTab As Integer
        Dim RowCount As String = ""
        On Error GoTo L1
        Field_ = ""
        Dim Pos As Integer
        ' "#not#" is what OffConnect leaves in Resors, so a read after OffConnect stops here.
        If Resors = "#not#" Or Resors = "" Then
            qqqtempy = "error: База данных не загружена !"
            ReadCell = qqqtempy
            Exit Function
        Else
            qqqtempy = "error: Критическая ошибка либо база данных не загружена!"
            If Dir$(Resors & "\config.dat") = "" And Hex(Asc(Mid$(Test_, 1, 1)) + Asc(Mid$(Test_, 3, 1)) + Asc(Mid$(Test_, 5, 1))) = 128 Then
                qqqtempy = "error: База данных не найдена, либо не верное подключение !"
                ReadCell = qqqtempy
                Exit Function
            End If
        End If
        qqq = FreeFile()
        ' config.dat is a file of 300-byte records written by Building_db: record 8 gives the key
        ' passed to Cript, record 4 is overwritten with the current time on every read, and record
        ' 9 gives the row count.
        FileOpen(qqq, Resors & "\config.dat", OpenMode.Random, RecordLength:=300)
        CodePass = ""
        FileGet(qqq, CodePass, 8)
        Call Pcode(CodePass)
        CodePass = UTA
        FilePut(qqq, CStr(Now()), 4)
        FileGet(qqq, RowCount, 9)
        Call Pcode(RowCount)
        RowCount = UTA
        FileClose(qqq)
        ' With 1 row, Cell_ = 5 stops here, while Cell_ = 0 passes and is refused further down,
        ' which is why the two messages differ by the final "!".
        If CInt(RowCount) < Cell_ Then
            qqqtempy = "error: Нет такой строки"
            ReadCell = qqqtempy
            FileClose(qqq)
            Exit Function
        End If

        ' The name search walks Tabel_ rows 1 to 195 and ends at the first empty name, so names
        ' must sit without gaps; with an empty NameTab_, Tab_ is used directly as the Tabel_ row.
        If NameTab_ <> "" Then
            org = 1
            Do While org <= 195
                If Tabel_(org, 1) = NameTab_ Then
                    MassTab = org
                    Exit Do
                End If
                If Tabel_(org, 1) = "" Then
                    qqqtempy = "error: Таблица не найдена !"
                    ReadCell = qqqtempy
                    Exit Function
                End If
                org = org + 1
            Loop
        Else
            If Tabel_(Tab_, 1) <> "" Then
                MassTab = Tab_
            Else
                qqqtempy = "error: Таблица не найдена !"
                ReadCell = qqqtempy
                Exit Function
            End If
        End If
        If Cell_ = 0 Then
            qqqtempy = "error: Нет такой строки !"
            ReadCell = qqqtempy
            Exit Function
        End If
        FileOpen(qqq, Resors & "\db.dat", OpenMode.Random, RecordLength:=RowLength)
        Row_ = ""
        ' The db.dat record number is the row number, and the record is decoded by Cript with the
        ' key read from record 8.
        FileGet(qqq, Row_, Cell_)
        Row_ = Cript(CodePass, Row_, False)
        Pos = 1
        If Row_ = "" Then
            qqqtempy = "error: Строка пуста !"
            ReadCell = qqqtempy
            FileClose(qqq)
            Exit Function
        End If
        ' Fields are packed side by side, so every column up to the wanted one is stepped over by
        ' its width and only the last slice is kept; in the test schema Title-15, Price-cur,
        ' Count-lng, Active-bol, Active starts at 1 + 15 + 11 + 8 = 35 with width 1.
        For org = 1 To MassTab
            If Tabel_(org, 1) = "" Then
                Field_ = "#error#"
                Exit For
            End If
            ' Widths: cur 11, lng 8, bol 1, fl and fil 8, the list types 9; any other code is read
            ' as a character count such as 15, and a non-numeric one makes CInt raise into L1.
            If Tabel_(org, 2) = "cur" Then
                qqqcell = 11
            ElseIf Tabel_(org, 2) = "lng" Then
                qqqcell = 8
            ElseIf Tabel_(org, 2) = "bol" Then
                qqqcell = 1
            ElseIf Tabel_(org, 2) = "fl" Or Tabel_(org, 2) = "fil" Then
                qqqcell = 8
            ElseIf Tabel_(org, 2) = "memo" Then
                qqqcell = 9
            ElseIf Tabel_(org, 2) = "text" Then
                qqqcell = 9
            ElseIf Tabel_(org, 2) = "num" Then
                qqqcell = 9
            ElseIf Tabel_(org, 2) = "label" Then
                qqqcell = 9
            Else
                qqqcell = CInt(Tabel_(org, 2))
            End If
            Field_ = Mid(Row_, Pos, qqqcell)
            Pos = Pos + qqqcell
        Next
        FileClose(qqq)
        ' List columns still count their 9 characters so later columns line up, but their field is
        ' refused here.
        If Tabel_(MassTab, 2) = "label" Or Tabel_(MassTab, 2) = "num" Or Tabel_(MassTab, 2) = "text" Or Tabel_(MassTab, 2) = "memo" Then
            ReadCell = "error: Это могомерный список следует использовать ReadTab"
            Exit Function
        End If
        ' File columns read the side file fil_<table>_<row> in the base folder: the 8-character
        ' value "copyform" returns that path, another non-empty value returns the whole file when
        ' it exists, and an empty value or a missing file gives "Файл отсутствует".
        If Tabel_(MassTab, 2) = "fl" Or Tabel_(MassTab, 2) = "fil" Then
            FilePath = Resors & "\fil_" & MassTab & "_" & Cell_
            If Field_ = "" Then
            ElseIf Field_ = "copyform" Then
                ReadCell = FilePath
                FileClose(qqq)
                Exit Function
            ElseIf Dir$(FilePath) <> "" Then
                FileOpen(qqq, FilePath, OpenMode.Input)
                ReadCell = InputString(qqq, CInt(LOF(qqq)))
                FileClose(qqq)
                Exit Function
            End If
            ReadCell = "error: Файл отсутствует"
            Exit Function
        End If
        ' Control characters 17 and 18 are removed and trailing spaces trimmed; file columns
        ' return before this and test their untrimmed field.
        Field_ = Replace(Field_, Chr(18), "")
        Field_ = Replace(Field_, Chr(17), "")
        ReadCell = RTrim(Field_)
        Exit Function
' Reached only through On Error, and returns qqqtempy as last set, which from the config.dat open
' onward is the critical-error message.
L1:
        FileClose(qqq)
        If msg = True Then MsgBox(qqqtempy, MsgBoxStyle.Critical, "Ошибка")
        ReadCell = qqqtempy
    End Function
    ''' <summary>
    ''' The key in record 8 is left as it is, so only records 6 and 7 change and existing rows keep
    ''' decoding with the same key.
    ''' </summary>
    Public Function NewPass(ByRef Login_ As String, ByRef Pass_ As String, ByRef NewLogin_ As String, ByRef NewPass_ As String) As String
        Dim FileNum As Integer
        Dim LoginCode As String
        Dim Passed As Long
        Dim org As Integer
        Dim CheckCode As String
        Dim Result As String
        Dim Record As String
        Result = "error: Критическая ошибка !"
        Record = ""
        Passed = 1
        CheckCode = ""
        On Error GoTo L0
        If Resors = "#not#" Or Resors = "" Then
            NewPass = "error: База данных не загружена !"
            Exit Function
        End If
        LoginCode = MD0(Mid$(Login_, 1, 15) & "" & Mid$(Pass_, 1, 15))
        FileNum = FreeFile()
        FileOpen(FileNum, Resors & "\config.dat", OpenMode.Random, RecordLength:=300)
        FileGet(FileNum, Record, 6)
        ' Passed starts at 1, becomes 2 when the MD0 value equals record 6 (Record then holds
        ' record 8), and reaches 3 only when the derived code also equals record 7.
        If LoginCode = Record Then
            Passed = Passed + 1
            FileGet(FileNum, Record, 8)
        End If
        ' For each of the first 30 character pairs the XOR is taken and only its first hex digit
        ' kept: codes 65 and 48 give 113, Hex "71", so "7"; both strings need 30 characters, since
        ' Asc of an empty Mid result raises into L0.
        For org = 1 To 30
            CheckCode = CheckCode & Mid(Hex(Asc(Mid(LoginCode, org, 1)) Xor Asc(Mid(Record, org, 1))), 1, 1)
        Next
        FileGet(FileNum, Record, 7)
        If CheckCode = Record Then
            Passed = Passed + 1
        End If
        If Passed = 3 Then
            ' The new code is built against the unchanged record 8, the same way Building_db built
            ' record 7.
            LoginCode = MD0(Mid$(NewLogin_, 1, 15) & "" & Mid$(NewPass_, 1, 15))
            FileGet(FileNum, Record, 8)
            CheckCode = ""
            For org = 1 To 30
                CheckCode = CheckCode & Mid(Hex(Asc(Mid$(LoginCode, org, 1)) Xor Asc(Mid$(Record, org, 1))), 1, 1)
            Next
            FilePut(FileNum, LoginCode, 6)
            FilePut(FileNum, CheckCode, 7)
            FileClose(FileNum)
            NewPass = "ok"
            Exit Function
        Else
            Result = "error: Неверный логин или пароль"
        End If
' Reached by a runtime error or by falling through after a failed check, so Result holds either
' the critical or the wrong-login message.
L0:
        If msg = True Then MsgBox(Result, MsgBoxStyle.Critical, "Ошибка")
        FileClose(FileNum)
        NewPass = Result
        Exit Function
    End Function
    ''' <remarks>Cоздания базы 4 параметра 1 Папка размещения базы 2 Файл declaration 3 Логин 4 Пароль</remarks>
    Public Function Building_db(ByRef FileDir_ As String, ByRef File_ As String, ByRef Login_ As String, ByRef Pass_ As String) As String
        Dim qqqdirsv As String
        On Error GoTo L0
        qqqdirsv = ""
        Dim resw() As String
        Dim qqv As String
        Dim qqt As String
        Dim cell As Long
        Dim fle5 As Long
        Dim qqq As Integer
        Dim org As Integer
        Dim qqqtempy As String = "error: Произошла критическая ошибка"
        File_ = Replace(File_, "\", "")
        File_ = Replace(File_, "/", "\")
        If Right(FileDir_, 1) <> "\" And Right(FileDir_, 1) <> "/" Then FileDir_ = FileDir_ & "\"
        If Dir$(FileDir_ & File_) = "" Then
            qqqtempy = "error: Нет билд файла = " & FileDir_ & File_
            Return qqqtempy
        End If
        If Len(Login_) > 32 Then Login_ = Microsoft.VisualBasic.Left(Login_, 31)
        If Len(Pass_) > 31 Then Pass_ = Microsoft.VisualBasic.Left(Pass_, 30)
        ' resw index equals config.dat record: 1 from Scode("0"), 2 to 4 the creation time, 5 the
        ' version, 6 the login hash, 7 the check code, 8 the key, 9 the row count "0", 10 the info
        ' text, 11 onward one table declaration each.
        ReDim resw(0 To 200)
        Call Scode("0")
        resw(1) = UTA
        resw(2) = Now()
        resw(3) = Now()
        resw(4) = Now()
        resw(5) = vercraftz()
        resw(6) = MD0(Mid$(Login_, 1, 15) & "" & Mid$(Pass_, 1, 15))
        Call Scode(CStr(Now()))
        resw(8) = UTA
        resw(7) = ""
        For org = 1 To 30
            resw(7) = resw(7) & Mid(Hex(Asc(Mid$(resw(6), org, 1)) Xor Asc(Mid$(resw(8), org, 1))), 1, 1)
        Next
        resw(9) = "0"
        resw(10) = ""
        cell = 10
        fle5 = 0
        qqq = FreeFile()
        qqt = ""
        FileOpen(qqq, FileDir_ & File_, OpenMode.Input, OpenAccess.Read)
        ' At most 2000 items are read; Input past the end of the file raises, so a script without
        ' endbilding ends in L0 with the message set just below.
        For org = 1 To 2000
            Input(qqq, qqt)
            qqt = Replace(qqt, Chr(148), "")
            ' The first item must begin with createdb4= in any letter case; on failure its first 9
            ' characters are added to the message.
            If org = 1 And Left(StrConv(qqt, VbStrConv.Lowercase), 10) <> "createdb4=" Then
                qqqtempy = "error: Ошибка в сценарии 'корявый скрипт' !" + Left(qqt, 9)
                FileClose(qqq)
                Return qqqtempy
            End If
            qqqtempy = "error: Не верно указан путь или имя файла. Либо такая папка существует."
            If Left(StrConv(qqt, VbStrConv.Lowercase), 10) = "createdb4=" Then
                ' The base folder is FileDir_ plus the name, so createdb4=Test under X\ gives
                ' X\Test\, created when missing; a folder already holding config.dat is refused.
                qqt = FileDir_ & Replace(qqt, "createdb4=", "", Compare:=CompareMethod.Text) & "\"
                If Not DirectoryE(qqt) Then MkDir(qqt)
                If Dir$(qqt & "config.dat") <> "" Then
                    qqqtempy = "error: База данных уже создана ! " + qqt
                    qqv = qqqtempy
                    FileClose(qqq)
                    Return qqv
                Else
                    qqqdirsv = qqt
                End If
            ElseIf Left(StrConv(qqt, VbStrConv.Lowercase), 5) = "info=" Then
                resw(10) = Microsoft.VisualBasic.Left(Replace(qqt, "info=", "", Compare:=CompareMethod.Text), 280)
            ElseIf Left(StrConv(qqt, VbStrConv.Lowercase), 12) = "createtable=" Then
                qqt = Replace(qqt, "createtable=", "", Compare:=CompareMethod.Text)
                cell = cell + 1
                resw(cell) = qqt
                fle5 = 1
                If Len(resw(10)) > 280 Then
                    resw(10) = Microsoft.VisualBasic.Left(resw(10), 280)
                End If
            ElseIf StrConv(qqt, VbStrConv.Lowercase) = "endbilding" Then
                Exit For
            End If
        Next
        FileClose(qqq)
        qqqtempy = "error: Ошибка при составлении криптографии."
        If qqqdirsv = "" Then
            qqqtempy = "error: Не указано название базы данных. Работа программы по установки базы данных прервана."
            qqv = qqqtempy
            FileClose(qqq)
            Return qqv
        End If
        If Dir$(qqqdirsv + "config.dat") <> "" Then
            qqqtempy = "error: База данных с таким названием создана."
            qqv = qqqtempy
            FileClose(qqq)
            Return qqv
        End If
        If fle5 = 0 Then
            qqqtempy = "error: Нет таблиц. Работа программы по установки базы данных прервана."
            qqv = qqqtempy
            FileClose(qqq)
            Return qqv
        End If
        qqqtempy = "error: Ошибка при записи в файл."
        FileOpen(qqq, qqqdirsv + "config.dat", OpenMode.Random, RecordLength:=300)
        For org = 1 To 10
            FilePut(qqq, resw(org), org)
        Next
        For org = 11 To 201
            ' Records 11 onward go through Scode; the first empty slot or slot 201 ends them, and
            ' record 9 is then rewritten with the Scode form of the row count, replacing the plain
            ' "0" from the first loop.
            If resw(org) = "" Or org = 201 Then Call Scode(resw(9)) : FilePut(qqq, UTA, 9) : Exit For
            Call Scode(resw(org))
            qqv = UTA
            FilePut(qqq, qqv, org)
        Next
        FileClose(qqq)
        qqv = "ok"
        FileClose(qqq)
        Return qqv
L0:
        FileClose(qqq)
        qqv = qqqtempy
        If msg = True Then MsgBox(qqqtempy, MsgBoxStyle.Critical, "Ошибка")
        Return qqv
    End Function
    ''' <summary>
    ''' Проверяет наличие директории
    ''' </summary>
    ''' <param name="strPathName"></param>
    ''' <returns>Возвращает True или False</returns>
    ''' <remarks></remarks>
    Public Function DirectoryE(ByVal strPathName As String) As Boolean
        Try
            Return System.IO.Directory.Exists(strPathName)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Closes file numbers 1 to 20, sets Resors to "#not#" so ReadCell, NewPass and OffConnect then
    ''' refuse with "База данных не загружена !", and empties columns 1 and 2 of Tabel_ rows 1 to
    ''' 197.
    ''' </summary>
    Public Function OffConnect() As String
        Dim org As Integer
        Dim col As Integer
        Dim err As String
        err = ""
        If Resors = "#not#" Or Resors = "" Then
            OffConnect = "error: База данных не загружена !"
            Exit Function
        End If
        For org = 1 To 20
            FileClose(org)
        Next
        err = "ok"
        Try
            Resors = "#not#"
            For org = 1 To 197
                For col = 1 To 2
                    Tabel_(org, col) = ""
                Next
            Next
        Catch
            err = "error: Ошибка в очистке массива или передачи данных переменным"
        End Try
        OffConnect = err
        Exit Function

    End Function
End Class

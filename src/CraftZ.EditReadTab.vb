Partial Public Class CraftZ

#Region "Команды"

    ''' <summary>
    ''' Returns the number of the list record written, or an error text. Cell_ is ByRef and is
    ''' replaced by the new row number when a row is appended. Select_ of 0, or above the current
    ''' count, means append rather than overwrite.
    ''' </summary>
    Public Function EditTab(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer, ByRef Select_ As Integer, ByRef Text_ As String) As String
        Dim size_ As Integer
        Dim fix_ As Integer
        Dim razrad As Integer
        Dim pos_x As Integer

        ' Any runtime failure jumps to flag1, which returns whichever Errorlog text was set last,
        ' so Errorlog is reassigned before each stage to name where it failed.
        On Error GoTo flag1
        Dim Errorlog As String = "error: Критическая ошибка либо база данных не загружена!"
        Dim Path As String
        Dim xTab As Integer
        Dim Otvet As String
        Dim pas As String
        Dim Text_Tab As String

        If Resors = "#not#" Or Resors = "" Then
            Return "error: База данных не загружена !"
        End If

        If Dir(Resors & "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then Otvet = "error: База данных не найдена !" : Return Otvet


        Dim pcod As String
        Dim nxs As Integer
        nxs = FreeFile()
        ' config.dat has 300-long records: 8 holds the encoded key, 9 the encoded row count, and 4
        ' and 3 receive timestamps.
        FileOpen(nxs, Resors & "\config.dat", OpenMode.Random, , , 300)
        pas = ""
        FileGet(nxs, pas, 8) : Call Pcode(pas) : pas = UTA
        ' Every call stamps the time into record 4, reads included.
        FilePut(nxs, CStr(Now()), 4)

        Dim Content As String
        pcod = "" : FileGet(nxs, pcod, 9) : Call Pcode(pcod) : pcod = UTA

        Dim gas As Integer
        Dim Ctr As Integer
        ' A Cell_ of 0, or one past the last row, means: append a new blank row and work on it.
        If CType(pcod, Integer) < Cell_ Or Cell_ = 0 Then
            FileClose(nxs)
            Dim tel As String
            FileOpen(nxs, Resors & "\db.dat", OpenMode.Random, , , RowLength)
            pcod = CInt(pcod) + 1
            tel = ""
            ' Builds the empty row by padding an empty value to each column's width. This
            ' type-to-width mapping must match the rebuilding loop below and ReadTab, or later
            ' slicing shifts.
            For Ctr = 1 To 195
                If Tabel_(Ctr, 1) = "" Or Tabel_(Ctr, 2) = "" Then
                    Exit For
                End If
                If Tabel_(Ctr, 2) = "cur" Then
                    gas = 11
                ElseIf Tabel_(Ctr, 2) = "lng" Then
                    gas = 8
                ElseIf Tabel_(Ctr, 2) = "bol" Then
                    gas = 1
                ElseIf Tabel_(Ctr, 2) = "fl" Or Tabel_(Ctr, 2) = "fil" Then
                    gas = 8
                ElseIf Tabel_(Ctr, 2) = "memo" Then
                    gas = 9
                ElseIf Tabel_(Ctr, 2) = "text" Then
                    gas = 9
                ElseIf Tabel_(Ctr, 2) = "num" Then
                    gas = 9
                ElseIf Tabel_(Ctr, 2) = "label" Then
                    gas = 9
                Else
                    gas = CType(Tabel_(Ctr, 2), Integer)
                End If
                tel = tel & Opt_Cell("", gas)
            Next
            ' The new row goes at the old count plus one: with 5 rows it lands in record 6, and
            ' record 9 of config.dat is then updated to 6.
            FilePut(nxs, Cript(pas, tel, True), CType(pcod, Integer))
            FileClose(nxs)
            FileOpen(nxs, Resors & "\config.dat", OpenMode.Random, , , 300)
            FilePut(nxs, CStr(Now()), 3)
            ' Because Cell_ is ByRef, the caller receives the new row number.
            Cell_ = pcod
            Scode(pcod) : pcod = UTA
            FilePut(nxs, pcod, 9)
        End If
        FileClose(nxs)

        ' Column lookup stops at the first empty name, so a name after a gap in Tabel_ is never
        ' found.
        If NameTab_ <> "" Then
            For Ctr = 1 To 195
                If Tabel_(Ctr, 1) = NameTab_ Then
                    xTab = Ctr : Exit For
                ElseIf Tabel_(Ctr, 1) = "" Then
                    Otvet = "error: Таблица не найдена !"
                    Return Otvet
                End If
            Next
        Else : If Tabel_(Tab_, 1) <> "" Then xTab = Tab_ Else Otvet = "error: Такой таблици не существует !" : Return Otvet
        End If
        ' Only list columns have a count field and an entry file; columns of other types are
        ' rejected here.
        If Tabel_(xTab, 2) <> "label" And Tabel_(xTab, 2) <> "num" And Tabel_(xTab, 2) <> "text" And Tabel_(xTab, 2) <> "memo" Then Return "error: Нет многомерного списка используете команду EditCell"

        ' There is one entry file per column and row; for example, tab_3_12 is for column 3 of row
        ' 12.
        Path = Resors & "\tab_" & xTab & "_" & Cell_

        Errorlog = "error: Стандарная функция edit работает не верно"

        FileClose(nxs)
        FileOpen(nxs, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        Text_Tab = ""
        FileGet(nxs, Text_Tab, Cell_)
        Content = Text_Tab
        razrad = 1
        Text_Tab = ""
        Content = Cript(pas, Content, False)

        Dim j As Integer
        Dim num_str As Integer
        ' Rewrites the whole row: every field is sliced out at the running offset razrad and
        ' padded back to its width, and only the target column's count changes.
        For j = 1 To 195
            If Tabel_(j, 1) = "" Then Exit For
            If Tabel_(j, 2) = "cur" Then
                size_ = 11
            ElseIf Tabel_(j, 2) = "lng" Then
                size_ = 8
            ElseIf Tabel_(j, 2) = "bol" Then
                size_ = 1
            ElseIf Tabel_(j, 2) = "fl" Or Tabel_(j, 2) = "fil" Then
                size_ = 8
            ElseIf Tabel_(j, 2) = "memo" Then
                ' fix_ is the record length of the entry file and is set only for the target
                ' column: 1010 for memo, 310 for text, 18 for num, 110 for label.
                If xTab = j Then fix_ = 1010
                size_ = 9
            ElseIf Tabel_(j, 2) = "text" Then
                If xTab = j Then fix_ = 310
                size_ = 9
            ElseIf Tabel_(j, 2) = "num" Then
                If xTab = j Then fix_ = 18
                size_ = 9
            ElseIf Tabel_(j, 2) = "label" Then
                If xTab = j Then fix_ = 110
                size_ = 9
            Else
                size_ = CType(Tabel_(j, 2), Integer)
            End If

            Dim Read_ As String
            Read_ = Mid(Content, razrad, size_)
            razrad = razrad + size_

            If xTab = j Then
                ' No entry file yet means this is the first entry: the count becomes 1 and pos_x
                ' stays 0, which is turned into 1 below.
                If Dir(Path) = "" Then
                    Read_ = "1"
                Else
                    num_str = type_LOG(Read_)
                    ' Worked case: a count of 3 with Select_ 0 or 7 makes the count 4 and the
                    ' entry goes to record 4; Select_ 2 keeps the count at 3 and overwrites record
                    ' 2.
                    If num_str < Select_ Or Select_ = 0 Or num_str = 0 Then Read_ = CInt(Read_) + 1 : pos_x = Read_ Else pos_x = Select_
                End If
            End If

            Read_ = Opt_Cell(Read_, size_)
            Text_Tab = Text_Tab + Read_
        Next
        ' The row is re-encrypted with the key from config.dat before it goes back to its record.
        Text_Tab = Cript(pas, Text_Tab, True)

        FilePut(nxs, Text_Tab, Cell_)
        FileClose(nxs)
        Errorlog = "error: Ошибка при внесение записи в файл"


        FileOpen(nxs, Path, OpenMode.Random, , , fix_)
        ' The entry is cut to its record (less the string's 2-byte length), as a field is cut to its width.
        Text_Tab = Cript(pas, Left(Text_, fix_ - 2), True)
        If pos_x = 0 Then pos_x = 1
        FilePut(nxs, Text_Tab, pos_x)
        FileClose(nxs)

        ' pos_x is an Integer, converted here to the String result.
        Return pos_x

' Closes the channel in case a file was open when the error hit; msg decides whether the error is
' also shown in a dialog.
flag1:  FileClose(nxs)
        If msg = True Then MsgBox(Errorlog, MsgBoxStyle.Critical, "Ошибка")
        Return Errorlog


    End Function

    ''' <summary>
    ''' Returns the decrypted entry number Select_ from the list of one cell, or an error text.
    ''' Unlike EditTab it never creates rows, and a Select_ of 0 is an error rather than an append.
    ''' </summary>
    Public Function ReadTab(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer, ByRef Select_ As Integer) As String

        Dim razrad As Integer
        Dim size_ As Integer
        Dim limit As Integer, fix_ As Integer

        On Error GoTo flag1

        Dim Errorlog As String
        Dim Path As String
        Dim xTab As Integer
        Dim Otvet As String
        Dim pas As String

        Dim read_content As String
        Dim scod As String
        Dim pcod As String
        Dim nxs As Integer
        ReadTab = ""


        If Resors = "#not#" Or Resors = "" Then
            Return "error: База данных не загружена !"
        End If

        Errorlog = "error: Критическая ошибка либо база данных не загружена!"

        If Dir(Resors & "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then Otvet = "error: База данных не найдена, либо не верное подключение !" : Return Otvet


        nxs = FreeFile()
        FileOpen(nxs, Resors & "\config.dat", OpenMode.Random, , , 300)
        pas = ""
        FileGet(nxs, pas, 8) : Call Pcode(pas) : pas = UTA
        FilePut(nxs, CStr(Now()), 4)

        pcod = "" : FileGet(nxs, pcod, 9) : Call Pcode(pcod) : pcod = UTA


        Dim key As String

        FileClose(nxs)


        ' Row numbers beyond the count stored in record 9 are rejected before any row is read.
        If CType(pcod, Long) < Cell_ Then Otvet = "error: Нет такой строки" : FileClose(nxs) : Return Otvet
        If NameTab_ <> "" Then
            For limit = 1 To 195
                If Tabel_(limit, 1) = NameTab_ Then
                    xTab = limit : Exit For
                ElseIf Tabel_(limit, 1) = "" Then
                    Otvet = "error: Таблица не найдена !"
                    Return Otvet
                End If
            Next
        Else : If Tabel_(Tab_, 1) <> "" Then xTab = Tab_ Else Otvet = "error: Такой таблици не существует !" : Return Otvet
        End If
        If Cell_ = 0 Then Otvet = "error: Нет такой строки !" : Return Otvet

        FileOpen(nxs, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        read_content = ""
        FileGet(nxs, read_content, Cell_)
        read_content = Cript(pas, read_content, False)
        scod = read_content

        razrad = 1
        key = ""
        ' A row that decrypts to nothing has never been written.
        If scod = "" Then Otvet = "error: Строка пуста !" : FileClose(nxs) : Return Otvet

        Dim j As Integer
        ' Walks the columns only up to the target, so after the loop ReadTab holds the target's
        ' raw count field. fix_ holds the entry length of the last list column met, which is the
        ' target when the target is a list column.
        For j = 1 To xTab
            If Tabel_(j, 1) = "" Then ReadTab = "#error#" : Exit For
            If Tabel_(j, 2) = "cur" Then
                size_ = 11
            ElseIf Tabel_(j, 2) = "lng" Then
                size_ = 8
            ElseIf Tabel_(j, 2) = "bol" Then
                size_ = 1
            ElseIf Tabel_(j, 2) = "fl" Or Tabel_(j, 2) = "fil" Then
                size_ = 8
            ElseIf Tabel_(j, 2) = "memo" Then
                fix_ = 1010
                size_ = 9
            ElseIf Tabel_(j, 2) = "text" Then
                fix_ = 310
                size_ = 9
            ElseIf Tabel_(j, 2) = "num" Then
                fix_ = 18
                size_ = 9
            ElseIf Tabel_(j, 2) = "label" Then
                fix_ = 110
                size_ = 9
            Else
                size_ = CType(Tabel_(j, 2), Integer)
            End If

            ReadTab = Mid(scod, razrad, size_)
            razrad = razrad + size_

        Next
        FileClose(nxs)

        If Tabel_(xTab, 2) = "label" Or Tabel_(xTab, 2) = "num" Or Tabel_(xTab, 2) = "text" Or Tabel_(xTab, 2) = "memo" Then
            ' A leading Chr(17) and any trailing spaces are removed from the count field before it
            ' is parsed.
            If Asc(Left(ReadTab, 1)) = "17" Then ReadTab = Replace(ReadTab, Chr(17), "")
            ReadTab = RTrim(ReadTab)
        Else
            Return "error: Нет многомерного списка используете команду ReadCell"
        End If


        Path = Resors & "\tab_" & xTab & "_" & Cell_
        If Dir(Path) = "" Then Return "error: Нет строк в списке"


        ' Any ",00" in type_LOG's result is removed before the count is converted to Integer.
        ' Select_ must then lie from 1 to that count.
        key = type_LOG(ReadTab) : key = Replace(key, ",00", "")
        If CType(key, Integer) < Select_ Or Select_ = 0 Or key = 0 Then Return "error: Такая строка отсутствует"

        ' Records are read with the same length EditTab used to write them, so record Select_
        ' lines up with the stored entry.
        FileOpen(nxs, Path, OpenMode.Random, , , fix_)

        read_content = "" : FileGet(nxs, read_content, Select_)

        FileClose(nxs)
        Return Cript(pas, read_content, False)
flag1:  FileClose(nxs)
        If msg = True Then MsgBox(Errorlog, MsgBoxStyle.Critical, "Ошибка")

        Return Errorlog
    End Function

#End Region
End Class

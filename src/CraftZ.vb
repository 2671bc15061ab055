' Портативная низкоуровневая СУБД
Partial Public Class CraftZ
    ' Таблица ключей 
    Dim KeyS(9) As String
    Dim air As Int64
    'Атомарные переменные диалога
    Dim Sis, III As String
    'Кодер
    Dim ruBBish(5) As String
    Dim Koding(20) As String
    ' Ресурсы базы
    Dim Resors As String
    ' UTA(нулевая ячейка с кодом)
    Dim UTA As String
    ' Data
    Dim Test_ As String
    ' Таблица таблиц
    Dim Tabel_(197, 2) As String
    ''' <summary>
    ''' Record length used to open db.dat in Random mode, so each row of the base is one
    ''' fixed-length record.
    ''' </summary>
    Dim RowLength As Integer
    'Обьявляем переменные
    Dim MITAKE_DIM As Boolean
    Dim Cross_line As Boolean = True
    ''' <summary>
    ''' When True, EditCell's error handler also shows the error text in a message box before
    ''' returning it; set through MSG_SHOW.
    ''' </summary>
    Dim msg As Boolean = False

    Public Function MITAKE() As Boolean
        'Проверка наличия примитивов  False -- на диске вирус
        Return MITAKE_DIM
    End Function

    Public Sub MSG_SHOW(ByVal a As Boolean)
        msg = a
    End Sub

    Public Sub CROSS_LINE_SHOW(ByVal a As Boolean)
        Cross_line = a
    End Sub


    Public Function vercraftz() As String
        'Версия
        Return "4.4"
    End Function
    ''' <summary>
    ''' Needs a loaded base (Resors neither "#not#" nor empty). The path is copied into res before
    ''' OffConnect is called, so the deletion works on the path known at entry.
    ''' </summary>
    Public Function KillDB() As String
        'Удаляет базу и папку с ресурсами
        'Успешный вызов "ok"
        Dim Massa As String = ""
        Dim res As String
        If Resors = "#not#" Or Resors = "" Then
            Massa = "error: База данных не загружена !"
            Return Massa
        End If
        res = Resors
        OffConnect()
        Dim ff As String
        Try
            ' Dir enumerates the files in res one by one; Kill(res & ff) gives a full path only
            ' because res ends with a separator.
            ff = Dir(res, vbNormal)
            While ff <> ""
                Kill(res & ff)
                ff = Dir()
            End While
        Catch ex As Exception
            ' A failure while deleting files stops here; files already removed stay removed and
            ' the folder is kept.
            Return "error: удаление не возможно !"
        End Try
        Massa = "ok"
        Try
            ' The trailing separator is dropped before RmDir; if the folder cannot be removed, the
            ' files are already gone and only the folder error is reported.
            res = Left(res, Len(res) - 1)
            RmDir(res)
        Catch
            Massa = "error: папка не удалена по месту= " & res
        End Try
        Return Massa
    End Function

    ''' <summary>
    ''' a is ByRef, so the caller's string is cut or padded to 30 characters. A running sum of
    ''' character codes is XORed with 100 and appended in hex. For "A": 65 xor 100 = 37 gives "25",
    ''' then a space makes the sum 97, and 97 xor 100 = 5 gives "5", so the code starts "255". The
    ''' result is lowercased and cut to 30 characters.
    ''' </summary>
    Public Function MD0(ByRef a As String) As String
        'Высчитывает код

        Dim X As Int64, d As Int32
        Dim Code, V As String
        X = 0 : Code = "" : a = Mid(a, 1, 30)
        a = a & Space(30 - Len(a))
        For d = 1 To 30
            V = Mid(a, d, 1)
            X = X + Asc(V)
            Code = Code & Hex(X Xor 100)
        Next
        Return Left(StrConv(Code, VbStrConv.Lowercase), 30)
    End Function

    ''' <summary>
    ''' Cuts or pads a to exactly s characters and also changes the caller's variable. Empty a
    ''' becomes s spaces, while s = 0 leaves a non-empty a unchanged. Examples: "ab" with 4 gives
    ''' "ab  ", and "abcdef" with 4 gives "abcd".
    ''' </summary>
    Public Function Opt_Cell(ByRef a As String, ByRef s As Int32) As String
        'Оптимизация размера ячейки

        If a = "" Then
            a = New String(" ", s)
        ElseIf s = 0 Then
            Return a
        ElseIf Len(a) >= s Then
            a = Left(a, s)
        Else
            a = a & New String(" ", s - Len(a))
        End If
        Return a
    End Function

    ''' <summary>
    ''' Edits one cell of a row in db.dat and returns the row number as text, or an "error: ..."
    ''' message. Cell_ is ByRef: passing 0, or a number above the stored row count, creates a new
    ''' blank row and writes its number back into Cell_. The target column is found by NameTab_ when
    ''' it is not empty, otherwise by the index Tab_.
    ''' </summary>
    Public Function EditCell(ByRef NameTab_ As String, ByRef Tab_ As Int32, ByRef Cell_ As Int32, ByRef Text_ As String) As String
        'Редактирует ячейку
        'введите Cell_=0 для автоматического создания новой ячейки результат возврат кода ячейки !
        Dim CodePass, X, Y, Z, V, Rdat As String
        Dim fh, inf, Busy, dd, DOD, h, i As Int32
        Dim Overwrite As Int64
        Dim Result As String
        EditCell = ""
        ' Any runtime error jumps to er, which returns the current Result. Result is reassigned
        ' before risky steps so the message names the stage that failed.
        On Error GoTo er
        CodePass = ""
        Result = "error: Нет параметров либо иное чтение файла !"
        If Resors = "#not#" Or Resors = "" Then
            Result = "error: База данных не загружена !"
            EditCell = Result
            Exit Function
        End If
        If Dir(Resors & "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then
            Result = "error: База данных не найдена !"
            EditCell = Result
            Exit Function
        End If
        h = FreeFile()
        ' config.dat records are 300 long. Record 8 holds the encoded key and record 9 the encoded
        ' row count, both decoded by Pcode into UTA. Record 4 gets the current time on every call.
        FileOpen(h, Resors & "\config.dat", OpenMode.Random, , OpenShare.Shared, 300)
        FileGet(h, CodePass, 8, False)
        Pcode(CodePass) : CodePass = UTA
        FilePut(h, Now, 4, False)
        FileGet(h, Rdat, 9, False) : Pcode(Rdat) : Rdat = UTA
        ' New row: Cell_ becomes the stored count plus one, record 3 gets the time, and the new
        ' count is encoded by Scode and stored before the blank row is built.
        If CInt(Rdat) < Cell_ Or Cell_ = 0 Then
            FilePut(h, Now, 3, False)
            Cell_ = Rdat : Cell_ = Cell_ + 1
            Scode(Cell_)
            FilePut(h, UTA, 9, False)
            FileClose(h)
            FileOpen(h, Resors & "\db.dat", OpenMode.Random, , OpenShare.Shared, RowLength)
            'Создаем новую строку
            Z = ""
            ' Column widths: cur 11, lng 8, bol 1, fl/fil 8, memo/text/num/label 9; any other type
            ' field is itself the width. For columns lng, bol, "20" the row is 8+1+20 = 29 spaces.
            ' The loop stops at the first column lacking a name or a type.
            For dd = 1 To 195
                If Tabel_(dd, 1) = "" Or Tabel_(dd, 2) = "" Then Exit For
                If Tabel_(dd, 2) = "cur" Then inf = 11
                If Tabel_(dd, 2) = "lng" Then inf = 8
                If Tabel_(dd, 2) = "bol" Then inf = 1
                If Tabel_(dd, 2) = "fl" Or Tabel_(dd, 2) = "fil" Then inf = 8
                If Tabel_(dd, 2) = "memo" Then inf = 9
                If Tabel_(dd, 2) = "text" Then inf = 9
                If Tabel_(dd, 2) = "num" Then inf = 9
                If Tabel_(dd, 2) = "label" Then inf = 9
                If Tabel_(dd, 2) <> "cur" And Tabel_(dd, 2) <> "lng" And Tabel_(dd, 2) <> "bol" And Tabel_(dd, 2) <> "fl" And Tabel_(dd, 2) <> "fil" And Tabel_(dd, 2) <> "memo" And Tabel_(dd, 2) <> "text" And Tabel_(dd, 2) <> "num" And Tabel_(dd, 2) <> "label" Then inf = Tabel_(dd, 2)
                Z = Z & Opt_Cell("", inf)
            Next
            ' The blank row is encrypted with the key before it is stored at record Cell_.
            FilePut(h, Cript(CodePass, Z, True), Cell_, False)
            FileClose(h)
        End If
        FileClose(h)
        'Проверка ошибки в имени Таблицы
        If NameTab_ <> "" Then
            ' The first empty name marks the end of the column list, so a name not found before it
            ' is reported as a missing table; DOD keeps the matched column index.
            For dd = 1 To 195 'Таблица ключей
                If Tabel_(dd, 1) = NameTab_ Then
                    DOD = dd
                    Exit For
                ElseIf Tabel_(dd, 1) = "" Then
                    Result = "error: Таблица не найдена !"
                    EditCell = Result
                    Exit Function
                End If
            Next
        Else
            If Tabel_(Tab_, 1) <> "" Then
                DOD = Tab_
            Else
                Result = "error: Таблица не найдена !"
                EditCell = Result
                Exit Function
            End If
        End If

        FileOpen(h, Resors & "\db.dat", OpenMode.Random, , OpenShare.Shared, RowLength)
        Rdat = ""
        ' The row is decrypted and rebuilt column by column into X. Untouched columns are copied
        ' from Y, and only column DOD gets the new value.
        FileGet(h, Rdat, Cell_, False)
        Y = Rdat
        i = 1
        X = ""
        Y = Cript(CodePass, Y, False)
        For dd = 1 To 195
            If Tabel_(dd, 1) = "" Then Exit For
            If Tabel_(dd, 2) = "cur" Then inf = 11
            If Tabel_(dd, 2) = "lng" Then inf = 8
            If Tabel_(dd, 2) = "bol" Then inf = 1
            If Tabel_(dd, 2) = "fl" Or Tabel_(dd, 2) = "fil" Then inf = 8
            If Tabel_(dd, 2) = "memo" Then inf = 9
            If Tabel_(dd, 2) = "text" Then inf = 9
            If Tabel_(dd, 2) = "num" Then inf = 9
            If Tabel_(dd, 2) = "label" Then inf = 9
            If Tabel_(dd, 2) <> "cur" And Tabel_(dd, 2) <> "lng" And Tabel_(dd, 2) <> "bol" And Tabel_(dd, 2) <> "fl" And Tabel_(dd, 2) <> "fil" And Tabel_(dd, 2) <> "memo" And Tabel_(dd, 2) <> "text" And Tabel_(dd, 2) <> "num" And Tabel_(dd, 2) <> "label" Then inf = Tabel_(dd, 2)
            ' i is the running offset: with widths 8 and 1, the second column starts at 9.
            V = Mid(Y, i, inf) : i = i + inf
            If DOD = dd Then
                'Проверка типов
                If Tabel_(dd, 2) = "lng" Then
                    ' lng, bol and cur values are converted by type_LOG, type_BOL and type_CUR
                    ' before storing.
                    V = type_LOG(Text_)
                ElseIf Tabel_(dd, 2) = "label" Or Tabel_(dd, 2) = "num" Or Tabel_(dd, 2) = "text" Or Tabel_(dd, 2) = "memo" Then
                    ' List-type columns are refused here and the file is closed before returning.
                    Result = "error: Это могомерный список следует использовать EditTab"
                    FileClose(h)
                    Return Result
                ElseIf Tabel_(dd, 2) = "bol" Then
                    V = type_BOL(Text_)
                ElseIf Tabel_(dd, 2) = "cur" Then
                    V = type_CUR(Text_)
                Else
                    If Tabel_(dd, 2) = "fl" Or Tabel_(dd, 2) = "fil" Then
                        'Обработка файла
                        If Text_ = "" Then
                            Rdat = Resors & "\fil_" & DOD & "_" & Cell_
                            If Dir(Rdat, vbNormal) <> "" Then Kill(Rdat)
                        ElseIf Left(Text_, 5) = "copy=" Then
                            Text_ = Mid(Text_, 6)
                            If InStr(Text_, ".") = 0 Then Rdat = "fil_" & DOD & "_" & Cell_ Else Rdat = "fil_" & DOD & "_" & Cell_
                            Rdat = Resors & "\" & Rdat
                            If Text_ <> Rdat Then FileCopy(Text_, Rdat)
                            Text_ = "copyform"
                        Else
                            ' The stored file is replaced by default; an "add" prefix makes the
                            ' write append to it instead.
                            Overwrite = 1
                            If Left(Text_, 3) = "add" Then Text_ = Mid(Text_, 4) : Overwrite = 0
                            ' "text=<path>" reads the whole source file and writes its content as
                            ' a line into the cell's file, storing "textform". A missing source
                            ' jumps to label 1, which stores "0".
                            If Left(Text_, 5) = "text=" Then
                                Text_ = Mid(Text_, 6)
                                If Dir(Text_, vbNormal) = "" Then GoTo 1
                                If InStr(Text_, ".") = 0 Then Rdat = "fil_" & DOD & "_" & Cell_ Else Rdat = "fil_" & DOD & "_" & Cell_
                                Rdat = Resors & "\" & Rdat
                                fh = FreeFile()
                                Result = "Error: Ошибка при открытие файла 'text='"
                                Busy = FileLen(Text_)
                                FileOpen(fh, Text_, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                                Text_ = InputString(fh, Busy)
                                FileClose(fh)

                                If Overwrite = 1 Then
                                    If Dir(Rdat, vbNormal) <> "" Then Kill(Rdat)
                                End If
                                FileOpen(fh, Rdat, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
                                PrintLine(fh, Text_)
                                FileClose(fh)
                                Text_ = "textform"
                                GoTo 2
1:                                  If Dir(Text_, vbNormal) = "" Then Text_ = "0"
2:
                            Else
                                ' Any other text is written as a line into the cell's file when a
                                ' file with that path exists, and the cell stores "pathfile".
                                ' Otherwise it stores "0". Both ways jump to 5, past V = Text_.
                                If Dir(Text_, vbNormal) <> "" Then
                                    If InStr(Text_, ".") = 0 Then Rdat = "fil_" & DOD & "_" & Cell_ Else Rdat = "fil_" & DOD & "_" & Cell_
                                    Rdat = Resors & "\" & Rdat
                                    fh = FreeFile()
                                    If Overwrite = 1 Then
                                        If Dir(Rdat, vbNormal) <> "" Then Kill(Rdat)
                                    End If
                                    FileOpen(fh, Rdat, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
                                    PrintLine(fh, Text_)
                                    FileClose(fh)
                                    Text_ = "pathfile"
                                    V = Text_
                                ElseIf Dir(Text_, vbNormal) = "" Then
                                    V = "0"
                                End If
                                GoTo 5
                            End If

                        End If
                    End If
                    ' For the copy= and text= cases this stores the marker word left in Text_.
                    V = Text_
                End If
5:
            End If
            ' Each value is padded or cut to its column width, keeping every row the same length.
            V = Opt_Cell(V, inf)
            X = X & V
        Next
        ' The rebuilt row is encrypted again and written back over the same record.
        X = Cript(CodePass, X, True)
        FilePut(h, X, Cell_)
        FileClose(h)
        Return Cell_
        'Обработчик ошибки
er:
        FileClose(h, fh)
        If msg = True Then MsgBox(Result, MsgBoxStyle.Critical, "Ошибка")
        Return Result
    End Function

    ''' <summary>
    ''' Combines each character of test by XOR with a character code taken from pass. EditCell calls
    ''' it with the same key both to turn stored rows into text and to turn them back. An empty key
    ''' yields an empty result rather than the input.
    ''' </summary>
    Private Function Cript(ByRef pass As String, ByRef test As String, ByRef d As Boolean) As String
        'Криптуем строку по ключу pass
        Dim k As String
        Dim b, X, r, voln As Int32
        Cript = "" : voln = 1 : b = 1
        If pass = "" Then Return ""
        If d = True Then b = 0
        For X = 1 To Len(test)
            k = Asc(Mid(pass, voln, 1))
            If Len(pass) + 1 = voln Then voln = 1
            r = Asc(Mid(test, X, 1))
            If r = -1 Then voln = 0
            Cript = Cript & Chr(CLng(k) Xor r)
        Next
        Return Cript
    End Function

End Class

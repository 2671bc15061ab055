Partial Public Class CraftZ

#Region "Компоненты за пределами API"

    'реализация входа в БД
    Public Function Connect_db(ByRef Login_ As String, ByRef Pass_ As String, ByRef FileConf_ As String) As String

        Dim FileConfs As Integer, Temp_Line As Long, TypeData As String, ERROR_SMT As String, Test_0 As String
        Dim BD_Data As String, NewStr As String, Sver As String, line_2 As String, TypeDatas As Long
        Dim Temp_w As Integer, Temp_Ir As Integer
        Dim Status_0 As Long
        Dim Filed() As Integer

        ' ERROR_SMT is reset before each risky stage, so a jump to label 12 returns a message
        ' naming the stage that failed.
        ERROR_SMT = ""
        'статус не верного входа
        Status_0 = 0

        Dim Logins_ As String

        Dim Test_SS As String


        Try
            ERROR_SMT = "error: критическая ошибка при открытие базы данных!"
            Test_0 = ""
            BD_Data = ""
            NewStr = ""
            Status_0 = 0
            'вернем значение по умолчанию
            RowLength = 5

            'принудительно закроем все открытые файлы освободив переменные

            OffConnect()

            ' The file name is cut off to leave the folder in Resors and then appended again.
            ' Double and triple backslashes are collapsed and forward slashes become backslashes.
            ' FileConf_ is ByRef, so a caller's variable gets the rewritten path.
            FileConf_ = Replace(FileConf_, "config.dat", "")
            Resors = FileConf_
            FileConf_ = (FileConf_ & "\config.dat")

            FileConf_ = Replace(FileConf_, "\\", "\")
            Resors = Replace(Resors, "\\", "\")

            FileConf_ = Replace(FileConf_, "\\\", "\")
            Resors = Replace(Resors, "\\\", "\")

            FileConf_ = Replace(FileConf_, "/", "\")
            Resors = Replace(Resors, "/", "\")

            ' A missing file sets Resors to "#not#". Status and DelCell check that value before
            ' touching any file.
            If Dir(FileConf_) = "" Then
                ERROR_SMT = "error: База данных не найдена : " & FileConf_
                'Смена режима работы ошибка
                Resors = "#not#"
                Connect_db = ERROR_SMT
                Exit Function

            End If

            FileConfs = FreeFile
            'Получение порядкового номера 
            line_2 = ""

        Catch
            GoTo 12
        End Try

        ERROR_SMT = "error: Файл занят !"

22:
        Try
            ' A failed open raises the file number by one and tries again. Reaching 60 gives up
            ' through label 12. The record length of 300 matches the one Status and DelCell use
            ' for config.dat.
            FileOpen(FileConfs, FileConf_, OpenMode.Random, OpenAccess.Default, OpenShare.Default, 300)
        Catch
            ERROR_SMT = "error: файл занят " & FileConfs
            FileConfs += 1
            If FileConfs = 60 Then GoTo 12
            GoTo 22
        End Try

        Try
            'проверяем читался ли этот файл ранее
            For Temp_Line = 1 To 195

                ' Records 11 to 205 hold one column definition each. The first empty record ends
                ' the list, and an empty record 11 means the database has no columns, so the
                ' connection fails.
                FileGet(FileConfs, line_2, 10 + Temp_Line)

                'если поля пустые 
                If line_2 = "" Then
                    If Temp_Line = 1 And line_2 = "" Then
                        ERROR_SMT = "error: Таблица не найдена !"
                        Connect_db = ERROR_SMT
                        'Смена режима работы ошибка
                        Resors = "#not#"
                        ReDim Filed(0)
                        Filed(0) = FileConfs
                        FileClose(Filed)
                        Exit Function
                    Else
                        'информация в файле завершена
                        Exit For
                    End If
                End If

                ' Pcode decodes into the shared field UTA. The text before the first "-" is the
                ' column name and the rest is the type. For example, "Count-lng" gives name Count
                ' and type lng.
                Pcode(line_2)

                line_2 = Left(UTA, InStr(UTA, "-") - 1)
                TypeData = Right(UTA, Len(UTA) - (Len(line_2) + 1))

                ERROR_SMT = "error: Ошибка при проверки данных"

                TypeData = StrConv(TypeData, vbLowerCase)

                ' Each type maps to its width inside a db.dat record. The four list types take 9,
                ' the width of the count kept in the record. An unknown type must be a number, or
                ' CInt throws and the method ends at label 12.
                Select Case TypeData
                    Case "cur"
                        TypeDatas = 11

                    Case "lng"
                        TypeDatas = 8

                    Case "bol"
                        TypeDatas = 1

                    Case "fil", "fl"
                        TypeDatas = 8

                    Case "memo", "text", "num", "label"
                        TypeDatas = 9
                    Case Else
                        TypeDatas = CInt(TypeData)
                End Select

                line_2 = Left(UTA, InStr(UTA, "-") - 1)

                ' Widths of 0 or 1 count as 2 toward RowLength. Tabel_ still keeps the type text.
                ' For example, columns lng, bol and 20 give RowLength 5 + 8 + 2 + 20 = 35, the
                ' record length later used to open db.dat.
                If TypeDatas <= 1 Then TypeDatas = 2

                ' Tabel_ holds the name in column 1 and the lowercased type in column 2. The other
                ' methods work out field offsets from these entries.
                Tabel_(Temp_Line, 1) = line_2
                Tabel_(Temp_Line, 2) = TypeData

                RowLength += CInt(TypeDatas)

            Next

            ' Record 6 is compared with the MD0 result of the login and password. Record 7 is
            ' compared with a value built from records 6 and 8.
            FileGet(FileConfs, Test_0, 6)

            FileGet(FileConfs, NewStr, 7)

            'выборка логина
            BD_Data = ""

            'выборка напаоля
            Sver = ""

            FileGet(FileConfs, BD_Data, 8)

            For Temp_w = 1 To 30
                ' For each of the first 30 positions, the character codes of records 6 and 8 are
                ' XORed and the first hex digit is kept. For example, 0x41 Xor 0x12 = 0x53 gives
                ' "5". If either record is shorter than 30 characters, Asc gets an empty string
                ' and throws, which leads to label 12.
                Sver += Mid(Hex(Asc(Mid(Test_0, Temp_w, 1)) Xor (Asc(Mid(BD_Data, Temp_w, 1)))), 1, 1)
            Next

            'Получение шифрового значения для логина
            Logins_ = (Mid(Login_, 1, 15) & "" & Mid(Pass_, 1, 15))
            ' Login and password are each cut to 15 characters before being joined, so only those
            ' prefixes matter.
            Test_SS = MD0(Logins_)

            'проверка является ли  логин и пароль теми же .....
            If Test_0 = Test_SS And Sver = NewStr Then
                Status_0 = 1
            End If
            'финальная проверка логин и пароль и статус пароля
            If Status_0 = 0 Then

                'Удаление таблицы так как введен не верный пароль
11:
                ' A failed login clears all 197 rows of Tabel_ and sets Resors to "#not#", so
                ' later calls have neither a schema nor a folder.
                For Temp_w = 1 To 197
                    For Temp_Ir = 1 To 2
                        Tabel_(Temp_w, Temp_Ir) = ""
                    Next
                Next
                ERROR_SMT = "stop: Логин или пароль не верны ! В доступе отказано"
                Resors = "#not#"

                GoTo 12

            End If

            ' An empty hash sends control back to label 11 and is refused even when it matched
            ' record 6.
            If Test_SS = "" Then GoTo 11


            Test_ = "fuck_me%22cracker_********"
            'работа при успешно введеных данных
            Connect_db = "ok"

        Catch
            GoTo 12
        End Try

        ' On success, control skips label 12. Both paths end at label 9, which closes the file.
        GoTo 9

12:
        Connect_db = ERROR_SMT
        Resors = "#not#"

9:
        Filed = {FileConfs}
        FileClose(Filed)

    End Function


    ' Статус БД 
    Public Function Status(ByRef INfo As Integer) As String
        ' Any error, including a failed open, goes to L0, which closes the file number and returns
        ' an error text.
        On Error GoTo L0
        ' INfo =
        ' 1 - расположение БД
        ' 2 - Показать столбци 
        ' 3 - Дата создания БД
        ' 4 - Последняя дата изменения в БД
        ' 5 - Последняя дата чтения из БД
        ' 6 - Версия программы 
        ' 7 - Всего строк
        ' 8 - описание БД (если оно есть)
        ' 9 - Авторские права (лицензия)

        Dim tempS As String, FileInfo As Integer, s As String
        Dim Filed() As Integer
        tempS = ""

        ' Status works only after a successful Connect_db has set Resors to the database folder.
        If Resors = "#not#" Or Resors = "" Then
            Status = "error: База данных не загружена !"
            Exit Function
        End If

        FileInfo = FreeFile
        FileOpen(FileInfo, Resors & "" & "\config.dat", OpenMode.Random, OpenAccess.Default, OpenShare.Default, 300)

        ' Records 2 to 5 hold the creation, change and read dates and the version. Record 9 holds
        ' the encoded row count and record 10 the description. Index 2 needs no file read, because
        ' it is built from Tabel_.
        If INfo = 0 Then
            s = "==== Помощь ====" & Chr(13) & _
          "0-Помощь" & Chr(13) & _
          "1-Место положение БД" & Chr(13) & _
          "2-Показать столбци" & Chr(13) & _
          "3-Дата создания БД" & Chr(13) & _
          "4-Последняя дата изменения в БД" & Chr(13) & _
          "5-Последняя дата чтения из БД" & Chr(13) & _
          "6-Версия программы " & Chr(13) & _
          "7-Всего строк" & Chr(13) & _
          "8-Описание БД (если оно есть)" & Chr(13) & _
          "9-Авторские права"

        ElseIf INfo = 1 Then
            s = Resors

        ElseIf INfo = 2 Then
            tempS = "::"
            For teme = 1 To 195
                If Tabel_(teme, 1) = "" Then Exit For
                ' Index 2 lists the columns, for example "::Title(20)::Count(lng)::".
                tempS = tempS & Tabel_(teme, 1) & "(" & Tabel_(teme, 2) & ")" & "::"
            Next
            s = tempS

        ElseIf INfo = 3 Then
            FileGet(FileInfo, tempS, 2)
            s = tempS

        ElseIf INfo = 4 Then
            FileGet(FileInfo, tempS, 3)
            s = tempS

        ElseIf INfo = 5 Then
            FileGet(FileInfo, tempS, 4)
            s = tempS

        ElseIf INfo = 6 Then
            FileGet(FileInfo, tempS, 5)
            s = "CraftZ ver: " & tempS

        ElseIf INfo = 7 Then
            ' The row count is stored encoded, like the column records, so Pcode must decode it.
            ' DelCell writes it back with Scode.
            FileGet(FileInfo, tempS, 9)
            Pcode(tempS)
            s = UTA

        ElseIf INfo = 8 Then
            FileGet(FileInfo, tempS, 10)
            If tempS = "" Then
                tempS = "= Нет описания ="
            End If
            s = tempS

        ElseIf INfo = 9 Then
            s = "Mirezo 2005 - 2006 (с)"

        Else
            ' An index outside 0 to 9 returns help text without the "error:" prefix.
            s = "Нет такого индекса в команде. Подробнее введите ключ 0."

        End If

        Filed = {FileInfo}
        FileClose(Filed)

        Status = s
        Exit Function

L0:
        s = "error: Ошибка в модуле при получение информации"

        Filed = {FileInfo}
        FileClose(Filed)

        Status = s

    End Function


    'преобразования ввода типа даных
    Public Function type_LOG(ByRef a As String) As String
        On Error GoTo L0

        Dim NewStr As String

        ' The input is cut to 20 characters. The backward loop then removes every non-digit:
        ' Replace removes all copies of a character, so each one is dealt with on its first visit.
        If Len(a) > 20 Then a = Left(a, 20)

        For wx = Len(a) To 1 Step -1
            NewStr = Mid(a, wx, 1)

            If NewStr = "1" Or NewStr = "2" Or NewStr = "3" Or NewStr = "4" Or NewStr = "5" Or NewStr = "6" Or NewStr = "7" Or NewStr = "8" Or NewStr = "9" Or NewStr = "0" Then
            Else
                a = Replace(a, NewStr, "")
            End If
        Next wx

        a = Replace(a, ".", ",")
        ' Only the first 8 digits are formatted. FormatNumber uses the current culture, and a
        ' trailing ",00" is then removed. An empty result makes FormatNumber throw, so "0" is
        ' returned.
        a = FormatNumber(Mid(a, 1, 8))
        a = Replace(a, ",00", "")

        Return a

L0:
        Return "0"

    End Function
    Public Function type_CUR(ByRef a As String) As String
        On Error GoTo L0

        Dim NewStr As String

        If Len(a) > 20 Then a = Left(a, 20)

        For wx = Len(a) To 1 Step -1
            NewStr = Mid(a, wx, 1)

            ' Digits, commas and dots are kept. Dots then become commas, and the first 11
            ' characters go through FormatCurrency for the current culture. Anything that fails to
            ' format returns "0".
            If NewStr = "1" Or NewStr = "2" Or NewStr = "3" Or NewStr = "4" Or NewStr = "5" Or NewStr = "6" Or NewStr = "7" Or NewStr = "8" Or NewStr = "9" Or NewStr = "0" Or NewStr = "," Or NewStr = "." Then
            Else
                a = Replace(a, NewStr, "")
            End If
        Next wx

        a = Replace(a, ".", ",")
        a = FormatCurrency(Mid(a, 1, 11))

        Return a

L0:
        Return "0"

    End Function
    Public Function type_BOL(ByRef a As String) As String
        On Error GoTo L0

        Dim Temp As Long

        ' Only the first character is kept. CInt just checks that it is numeric, so "1abc" gives
        ' "1" while "x" or an empty string gives "0". Because a is ByRef, the caller's string is
        ' shortened too.
        a = Left(a, 1)
        Temp = (CInt(a) + 1)

        Return a

L0:
        Return "0"

    End Function


    'удаление строки и таблицы
    Public Function DelCell(ByRef Cell_ As Integer) As String

        Dim TypeOk As Integer, FileSystem_w As Integer, tempS As String, line_2 As String
        Dim Temp_Line As Integer, ERROR_SMT As String
        Dim Filed() As Integer

        tempS = ""
        line_2 = ""
        ERROR_SMT = "error: Ошибка при удалении строки !"

        On Error GoTo L0

        If Resors = "#not#" Or Resors = "" Then
            DelCell = "База данных не загружена !"
            Exit Function
        End If


        'проверяем есть ли все файлы

        If Dir(Resors & "" & "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then DelCell = "error: База данных не найдена !" : Exit Function

        FileSystem_w = FreeFile

        ' Record 3 gets the current time, the change date that Status index 4 reports.
        FileOpen(FileSystem_w, Resors & "" & "\config.dat", OpenMode.Random, OpenAccess.Default, OpenShare.Default, 300)

        'пометка удаления 

        FilePut(FileSystem_w, CStr(Now()), 3)

        ' A decoded row count of "0" skips every change and still returns "ok".
        FileGet(FileSystem_w, tempS, 9)
        Pcode(tempS)
        tempS = UTA

        If tempS = "0" Then
        Else

            Temp_Line = CInt(tempS)
            ' A Cell_ above the row count is refused. Otherwise the count is lowered by one and
            ' stored again in encoded form before db.dat is edited.
            If Temp_Line < Cell_ Then FileClose(FileSystem_w) : DelCell = "error: Нет такой строки !" : Exit Function
            Scode(CStr(Temp_Line - 1))

            FilePut(FileSystem_w, UTA, 9)

            ReDim Filed(0)
            Filed(0) = FileSystem_w
            FileClose(Filed)


            'пометка удаления
            FileOpen(FileSystem_w, Resors & "" & "\db.dat", OpenMode.Random, OpenAccess.Default, OpenShare.Default, RowLength)

            'если строка пробег соответствует строк ах или это крайняя строка

            If tempS = "1" Or Temp_Line = Cell_ Then
                ' When deleting the last row or the only row, every column's fil_ and tab_ side
                ' files for that row are deleted. The record is then emptied, because line_2 is
                ' still an empty string.
                For TypeOk = 1 To 195
                    If Tabel_(TypeOk, 1) = "" Then Exit For
                    If Dir(Resors & "\fil_" & TypeOk & "_" & Cell_) <> "" Then
                        Kill(Resors & "\fil_" & TypeOk & "_" & Cell_)
                    End If
                    If Dir(Resors & "\tab_" & TypeOk & "_" & Cell_) <> "" Then
                        Kill(Resors & "\tab_" & TypeOk & "_" & Cell_)
                    End If
                Next

                FilePut(FileSystem_w, line_2, Temp_Line)

            Else

                ' Otherwise the last row takes the deleted row's place. Its side files are renamed
                ' to the deleted row's names after those are removed. With 5 rows, deleting row 2
                ' moves row 5 into slot 2, so row order is not kept.
                For TypeOk = 1 To 195

                    If Tabel_(TypeOk, 1) = "" Then Exit For

                    If Dir(Resors & "\tab_" & TypeOk & "_" & tempS) <> "" Then
                        If Dir(Resors & "\tab_" & TypeOk & "_" & Cell_) <> "" Then Kill(Resors & "\tab_" & TypeOk & "_" & Cell_)
                        Rename(Resors & "\tab_" & TypeOk & "_" & tempS, Resors & "\tab_" & TypeOk & "_" & Cell_)
                    End If
                    If Dir(Resors & "\fil_" & TypeOk & "_" & tempS) <> "" Then
                        If Dir(Resors & "\fil_" & TypeOk & "_" & Cell_) <> "" Then Kill(Resors & "\fil_" & TypeOk & "_" & Cell_)
                        Rename(Resors & "\fil_" & TypeOk & "_" & tempS, Resors & "\fil_" & TypeOk & "_" & Cell_)
                    End If

                Next

                'если вдруг есть перепись 
                FileGet(FileSystem_w, line_2, Temp_Line)
                ' The last record is copied over Cell_ and then emptied.
                FilePut(FileSystem_w, line_2, Cell_)

                line_2 = ""
                FilePut(FileSystem_w, line_2, Temp_Line)

            End If

        End If

        ReDim Filed(0)
        Filed(0) = FileSystem_w
        FileClose(Filed)

        DelCell = "ok"
        Exit Function

L0:
        ReDim Filed(0)
        Filed(0) = FileSystem_w
        FileClose(Filed)

        ' A message box appears only when msg is set. The error text is returned either way.
        If msg Then MsgBox(ERROR_SMT, vbCritical, "Ошибка")

        DelCell = ERROR_SMT

    End Function


#End Region

End Class

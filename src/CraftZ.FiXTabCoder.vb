Option Strict Off
Option Explicit On

Partial Public Class CraftZ

#Region "Читать запись таблицы базы данных (файла)"
    ' Возвращяет значение (недешифрованное) записи таблицы БД для редактирования.
    Public Function FiXTab(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer) As Integer
        ' Returns the entry count held in the list-type field (label, num, text or memo) of row
        ' Cell_ in db.dat, the count EditTab raises when it appends an entry; refusals, non-list
        ' columns and errors all give 0.
        Dim Tag_N As Integer
        On Error GoTo Error_

        Dim code_ As String
        ' In VB.NET every name in this list is typed Integer, not only the last one.
        Dim length_, X, f_file, point_length, Raz_mer, number_N As Integer
        Dim No As String
        Dim conv_memo_ As String = ""

        If Resors = "#not#" Or Resors = "" Then
            FiXTab = 0 : Exit Function
        End If

        ' No is what the Error_ handler returns, so a failure reads to the caller as a count of 0.
        No = "0"

        If Dir(Resors & "\config.dat", vbNormal) = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then
            FiXTab = 0 : Exit Function
        End If

        f_file = FreeFile()
        FileOpen(f_file, Resors & "\config.dat", OpenMode.Random, , , 300)
        code_ = ""
        ' Pcode leaves its decoded text in UTA and does not change its argument, so code_ has to
        ' be reloaded from UTA; this record 8 value is the key later passed to Cript.
        FileGet(f_file, code_, 8)
        Pcode(code_)
        code_ = UTA
        ' Record 4 is overwritten with the current time on every call, even when the function then
        ' returns 0.
        FilePut(f_file, CStr(Now), 4)
        ' Record 9 holds the number of rows in db.dat, encoded the same way as the key, and is
        ' checked against Cell_ below.
        Dim slot_last As String = "" : FileGet(f_file, slot_last, 9) : Pcode(slot_last) : slot_last = UTA
        FileClose(f_file)
        '***** если нет слотов на запрашиваемую таблицу 
        If CInt(slot_last) < Cell_ Then
            FiXTab = 0
            FileClose(f_file)
            Exit Function
        End If
        ' The named lookup walks slots 1 to 195 through GoTo; a blank name ends the list with 0,
        ' while a name not found in 195 slots falls through to label 10 with Tag_N still 0.
        If NameTab_ <> "" Then
            X = 1
Readie:
            If Tabel_(X, 1) = NameTab_ Then Tag_N = X : GoTo 10
            If Tabel_(X, 1) = "" Then 'если таблицы нет 
                FiXTab = 0 : Exit Function
            End If
            X = X + 1
            If X <= 195 Then GoTo Readie
        Else
            ' Without a name, Tab_ is taken directly as the column index.
            If Tabel_(Tab_, 1) <> "" Then
                Tag_N = Tab_
            Else
                FiXTab = 0 : Exit Function
            End If
        End If

10:
        ' Random-mode record numbers start at 1, so row 0 is refused.
        If Cell_ = 0 Then
            FiXTab = 0 : Exit Function
        End If

        ' Rows are RowLength long and are decrypted with the record 8 key before the fields are
        ' sliced.
        FileOpen(f_file, Resors & "\db.dat", OpenMode.Random, , , RowLength)
        Dim record_An As String = ""
        FileGet(f_file, record_An, Cell_)
        record_An = Cript(code_, record_An, False)
        Dim record_memo_ As String = record_An
        number_N = 1
        If record_memo_ = "" Then
            FiXTab = 0 : FileClose(f_file) : Exit Function
        End If
        ' Widths are cur 11, lng 8, bol 1, fl/fil 8 and 9 for list types, and any other type is
        ' its own numeric width; the loop stops at Tag_N, so conv_memo_ ends as the target field,
        ' e.g. with bol then label the label field is characters 2 to 10.
        For X = 1 To Tag_N
            If Tabel_(X, 1) = "" Then conv_memo_ = "0" : Exit For

            If Tabel_(X, 2) = "cur" Then
                length_ = 11
            ElseIf Tabel_(X, 2) = "lng" Then
                length_ = 8
            ElseIf Tabel_(X, 2) = "bol" Then
                length_ = 1
            ElseIf Tabel_(X, 2) = "fl" Or Tabel_(X, 2) = "fil" Then
                length_ = 8
            ElseIf Tabel_(X, 2) = "memo" Then
                point_length = 1010
                length_ = 9
            ElseIf Tabel_(X, 2) = "text" Then
                point_length = 310
                length_ = 9
            ElseIf Tabel_(X, 2) = "num" Then
                point_length = 18
                length_ = 9
            ElseIf Tabel_(X, 2) = "label" Then
                point_length = 110
                length_ = 9
            Else
                length_ = Tabel_(X, 2)
            End If
            conv_memo_ = Mid(record_memo_, number_N, length_)
            number_N = number_N + length_
        Next X
        FileClose(f_file)
        If Tabel_(Tag_N, 2) = "label" Or Tabel_(Tag_N, 2) = "num" Or Tabel_(Tag_N, 2) = "text" Or Tabel_(Tag_N, 2) = "memo" Then
            ' An empty field counts as 0, and a field starting with character 17 has every
            ' character 17 removed before trimming.
            If conv_memo_ = "" Then
                conv_memo_ = "0"
            Else
                If Asc(Left(conv_memo_, 1)) = 17 Then conv_memo_ = Replace(conv_memo_, Chr(17), "")
            End If
            conv_memo_ = RTrim(conv_memo_)
        Else
            FiXTab = 0
            Exit Function
        End If

        If Asc(Left(conv_memo_, 1)) = 17 Then conv_memo_ = Replace(conv_memo_, Chr(17), "")
        ' Option Strict Off converts the trimmed text to Integer here, so a non-numeric field
        ' raises an error and the handler returns 0.
        Raz_mer = RTrim(conv_memo_)
        ' A stored count of -1 is reported as 0.
        If Raz_mer = -1 Then Raz_mer = 0
        FiXTab = Raz_mer
        Exit Function
' The handler closes the file number and returns No; with msg set the message box shows that same
' "0".
Error_:
        FileClose(f_file)
        FiXTab = No
        If msg Then MsgBox(No, MsgBoxStyle.Critical, "Ошибка")
    End Function
    ''' <summary>
    ''' Writes text_ as given into record 10 of config.dat, with no Scode or Cript call, and returns
    ''' "ok" or an error string.
    ''' </summary>
    Public Function CommentEdit(text_ As String) As String
        On Error GoTo Error_
        ' Jumping to 38 inside the If gives an unloaded database the same message as a missing
        ' config.dat.
        If Resors = "#not#" Or Resors = "" Then GoTo 38
        If Dir(Resors & "\config.dat", vbNormal) = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then
38:
            CommentEdit = "error: База данных не загружена !"
            Exit Function
        End If
        Dim exp_file As String
        ' The file number is taken before FileOpen so the Error_ handler has a number to close.
        Dim f_file As Integer = FreeFile()
        FileOpen(f_file, Resors & "\config.dat", OpenMode.Random, , , 300)
        FilePut(f_file, text_, 10)
        exp_file = "ok"
        FileClose(f_file)
        Return exp_file
Error_:
        exp_file = "error: Ошибка при внесение изменений."
        FileClose(f_file)
        Return exp_file
    End Function
#End Region
    ''' <summary>
    ''' Fills KeyS(0) to KeyS(9) with the symbol set chosen by air; Scode writes each decimal digit
    ''' d as KeyS(d) and Pcode maps symbols back through the same set, so both sides must load the
    ''' same air.
    ''' </summary>
    Private Sub LoadKeyS()
        If air = 1 Then
            KeyS(0) = "@" : KeyS(1) = "$" : KeyS(2) = "%" : KeyS(3) = "^" : KeyS(4) = "5" : KeyS(5) = "*" : KeyS(6) = "(" : KeyS(7) = ")" : KeyS(8) = "9" : KeyS(9) = "0" : Exit Sub
        ElseIf air = 2 Then
            KeyS(0) = "a" : KeyS(1) = "9" : KeyS(2) = "w" : KeyS(3) = "8" : KeyS(4) = "0" : KeyS(5) = "t" : KeyS(6) = "y" : KeyS(7) = "u" : KeyS(8) = "3" : KeyS(9) = "o" : Exit Sub
        ElseIf air = 3 Then
            KeyS(0) = "~" : KeyS(1) = "@" : KeyS(2) = "$" : KeyS(3) = "1" : KeyS(4) = "(" : KeyS(5) = "2" : KeyS(6) = ";" : KeyS(7) = "{" : KeyS(8) = "0" : KeyS(9) = "[" : Exit Sub
        ElseIf air = 4 Then
            KeyS(0) = "2" : KeyS(1) = "8" : KeyS(2) = "9" : KeyS(3) = "0" : KeyS(4) = "+" : KeyS(5) = "-" : KeyS(6) = "/" : KeyS(7) = "4" : KeyS(8) = "5" : KeyS(9) = "6" : Exit Sub
        ElseIf air = 5 Then
            KeyS(0) = "A" : KeyS(1) = "S" : KeyS(2) = "D" : KeyS(3) = "F" : KeyS(4) = "8" : KeyS(5) = "H" : KeyS(6) = "0" : KeyS(7) = "9" : KeyS(8) = "C" : KeyS(9) = "1" : Exit Sub
        ElseIf air = 6 Then
            KeyS(0) = "[" : KeyS(1) = "}" : KeyS(2) = "]" : KeyS(3) = "{" : KeyS(4) = "|" : KeyS(5) = "\" : KeyS(6) = "?" : KeyS(7) = "0" : KeyS(8) = "6" : KeyS(9) = "1" : Exit Sub
        ElseIf air = 7 Then
            KeyS(0) = "Z" : KeyS(1) = "3" : KeyS(2) = "X" : KeyS(3) = "z" : KeyS(4) = "2" : KeyS(5) = "y" : KeyS(6) = "0" : KeyS(7) = "u" : KeyS(8) = "p" : KeyS(9) = "q" : Exit Sub
        ElseIf air = 8 Then
            KeyS(0) = "*" : KeyS(1) = "^" : KeyS(2) = "(" : KeyS(3) = ")" : KeyS(4) = "_" : KeyS(5) = "=" : KeyS(6) = "+" : KeyS(7) = "5" : KeyS(8) = "8" : KeyS(9) = "9" : Exit Sub
        ElseIf air = 9 Then
            KeyS(0) = "4" : KeyS(1) = "R" : KeyS(2) = "T" : KeyS(3) = "Y" : KeyS(4) = "8" : KeyS(5) = "I" : KeyS(6) = "O" : KeyS(7) = "P" : KeyS(8) = "9" : KeyS(9) = "M" : Exit Sub
        ElseIf air = 10 Then
            KeyS(0) = "4" : KeyS(1) = "A" : KeyS(2) = "Z" : KeyS(3) = "8" : KeyS(4) = "D" : KeyS(5) = "R" : KeyS(6) = "T" : KeyS(7) = "g" : KeyS(8) = "6" : KeyS(9) = "l" : Exit Sub
        ElseIf air = 11 Then
            KeyS(0) = "@" : KeyS(1) = "F" : KeyS(2) = "5" : KeyS(3) = "-" : KeyS(4) = "W" : KeyS(5) = "L" : KeyS(6) = "4" : KeyS(7) = "." : KeyS(8) = ">" : KeyS(9) = "8" : Exit Sub
        ElseIf air = 11 Then
            KeyS(0) = "9" : KeyS(1) = "F" : KeyS(2) = "5" : KeyS(3) = "-" : KeyS(4) = "W" : KeyS(5) = "L" : KeyS(6) = "?" : KeyS(7) = "3" : KeyS(8) = ">" : KeyS(9) = "1" : Exit Sub
        ElseIf air = 12 Then
            KeyS(0) = "0" : KeyS(1) = "1" : KeyS(2) = "9" : KeyS(3) = "5" : KeyS(4) = "6" : KeyS(5) = "8" : KeyS(6) = "7" : KeyS(7) = "2" : KeyS(8) = "3" : KeyS(9) = "4" : Exit Sub
        ElseIf air = 13 Then
            KeyS(0) = "!" : KeyS(1) = "1" : KeyS(2) = "@" : KeyS(3) = "0" : KeyS(4) = "3" : KeyS(5) = "4" : KeyS(6) = "5" : KeyS(7) = "_" : KeyS(8) = "=" : KeyS(9) = "0" : Exit Sub
        ElseIf air = 14 Then
            KeyS(0) = "/" : KeyS(1) = "8" : KeyS(2) = "5" : KeyS(3) = "6" : KeyS(4) = "3" : KeyS(5) = "2" : KeyS(6) = "7" : KeyS(7) = "4" : KeyS(8) = "1" : KeyS(9) = "-" : Exit Sub
        ElseIf air = 15 Then
            KeyS(0) = "~" : KeyS(1) = "`" : KeyS(2) = "!" : KeyS(3) = "'" : KeyS(4) = ":" : KeyS(5) = ";" : KeyS(6) = "7" : KeyS(7) = "9" : KeyS(8) = "8" : KeyS(9) = "5" : Exit Sub
        ElseIf air = 16 Then
            KeyS(0) = "1" : KeyS(1) = "3" : KeyS(2) = "e" : KeyS(3) = "r" : KeyS(4) = "t" : KeyS(5) = "y" : KeyS(6) = "u" : KeyS(7) = "l" : KeyS(8) = "4" : KeyS(9) = "2" : Exit Sub
        ElseIf air = 17 Then
            KeyS(0) = "z" : KeyS(1) = "b" : KeyS(2) = "n" : KeyS(3) = "1" : KeyS(4) = "2" : KeyS(5) = "3" : KeyS(6) = "4" : KeyS(7) = "v" : KeyS(8) = "c" : KeyS(9) = "x" : Exit Sub
        ElseIf air = 18 Then
            KeyS(0) = "8" : KeyS(1) = "9" : KeyS(2) = "0" : KeyS(3) = "s" : KeyS(4) = "d" : KeyS(5) = "f" : KeyS(6) = "g" : KeyS(7) = "3" : KeyS(8) = "2" : KeyS(9) = "1" : Exit Sub
        ElseIf air = 19 Then
            KeyS(0) = "q" : KeyS(1) = "w" : KeyS(2) = "e" : KeyS(3) = "r" : KeyS(4) = "t" : KeyS(5) = "y" : KeyS(6) = "u" : KeyS(7) = "0" : KeyS(8) = "7" : KeyS(9) = "5" : Exit Sub
        ElseIf air = 20 Then
            KeyS(0) = "3" : KeyS(1) = "l" : KeyS(2) = "/" : KeyS(3) = "*" : KeyS(4) = "5" : KeyS(5) = "_" : KeyS(6) = "-" : KeyS(7) = "0" : KeyS(8) = "~" : KeyS(9) = "`" : Exit Sub
        Else
            If msg Then MsgBox("Не совместимость версий или повреждение базы данных!", MsgBoxStyle.Critical)
        End If
    End Sub

#Region "Шифровальщик таблицы"
    ''' <summary>
    ''' Encodes max into UTA: each character code plus an offset cp becomes three digits, each digit
    ''' becomes a KeyS symbol, fillers are scattered in, and cp, a random Koding word and the air
    ''' marker Sis are appended.
    ''' </summary>
    Private Sub Scode(ByRef max As String)
        On Error GoTo ONE
        Dim run_ As Integer
        'Главный ключь со словами
        Koding(0) = ""
        Koding(1) = "N|ъ&"
        Koding(2) = "UъR*|"
        Koding(3) = "WwWъ{=}"
        Koding(4) = "&VHъ"
        Koding(5) = "@ъWDCc1"
        Koding(6) = "HRъT^^"
        Koding(7) = "<KъI(_"
        Koding(8) = "!~Sъ0"
        Koding(9) = "VGYъ0"
        Koding(10) = "QSъ+V1*"
        Koding(11) = "@#$ъъQ"
        Koding(12) = "UR*ъ|"
        Koding(13) = "Wwъ||W{=}"
        Koding(14) = "&*VъH"
        Koding(15) = "@WYъCc1"
        Koding(16) = "HRTъ+"
        Koding(17) = "<KIъf(_"
        Koding(18) = "!0~ъS0"
        Koding(19) = "VGtъY0"
        Koding(20) = "QS`ъCV`1*"

        ' Empty input clears III and returns before UTA is set, so UTA keeps whatever it held
        ' before.
        If max = "" Then
            III = ""
            Exit Sub
        End If

        Dim kay_value, digit, Ily_Val_ As String
        Dim Hard As String
        Dim ml_z, palto As Integer
        Dim Ghtu As String = ""
        Dim perkey, wam, All_Key As String
        Dim cp As Integer

        Ily_Val_ = max
        Hard = ""
        ' cp is 0 to 8, a single digit, which is what lets Pcode read it back as the
        ' second-to-last character.
        cp = Int(Rnd() * 9) + 0
        ' air is 1 to 12 and picks both the KeyS set and the Sis marker that ends the result.
        air = Int(Rnd() * 12) + 1
        Sis = Choose(air, "*", "+", "/", "0", "!", "=", "&", "#", "Q", "L", "_", "@", "z", "x", "y", "E", "e", "T", "t", "u")
        LoadKeyS()
        For ml_z = 1 To Len(Ily_Val_)
            kay_value = Asc(Mid(Ily_Val_, ml_z, 1))
            palto = CInt(kay_value)
            kay_value = palto + cp
            ' Codes are padded to three digits, so a code of 65 with cp 4 gives 69, then "069",
            ' then KeyS(0), KeyS(6), KeyS(9).
            If Len(kay_value) = 1 Then
                kay_value = "00" + kay_value
            ElseIf Len(kay_value) = 2 Then
                kay_value = "0" + kay_value
            End If
            wam = ""
            perkey = KeyS(CInt(Mid((kay_value), 1, 1))) : wam = wam & perkey
            perkey = KeyS(CInt(Mid((kay_value), 2, 1))) : wam = wam & perkey
            perkey = KeyS(CInt(Mid((kay_value), 3, 1))) : wam = wam & perkey

            '/////// добавляем бред 
            run_ = Int(Rnd() * 2) + 0
            If run_ = 0 Then
                Triplex()
                run_ = Int(Rnd() * 5) + 1
                Ghtu = ruBBish(run_)
            End If

            Hard = Hard & wam & Ghtu
            Ghtu = ""
        Next ml_z

        ' One of Koding(0) to Koding(19) is inserted between cp and the marker; Pcode strips every
        ' Koding word before reading the tail.
        digit = Koding(Int(Rnd() * 20) + 0)

        All_Key = Hard & cp & digit & Sis
        III = All_Key
        UTA = III
        ' Clear_IT empties III and Sis, so UTA is the only place the result survives.
        Clear_IT()

        Exit Sub
ONE:
        If msg Then MsgBox("Не совместимость версий или повреждение базы данных!", MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Reverses Scode and leaves the decoded text in UTA; on empty input, "&lt;not items&gt;" or an
    ''' exception UTA is left as it was.
    ''' </summary>
    Private Sub Pcode(ByRef max As String)
        Dim seca, pich As String
        Dim zero_ As Long
        Dim red_ As String
        Dim mar, rock As Integer
        Dim MARFA, Ily_Val_ As String
        Dim Charm_, SAM As Integer

        If max = "" Then
            Exit Sub
        End If

        Dim conv_ As String = ""
        Dim conv_code_ As String = ""
        Dim ret_sens As String = ""

        Koding(0) = " "
        Koding(1) = "N|ъ&"
        Koding(2) = "UъR*|"
        Koding(3) = "WwWъ{=}"
        Koding(4) = "&VHъ"
        Koding(5) = "@ъWDCc1"
        Koding(6) = "HRъT^^"
        Koding(7) = "<KъI(_"
        Koding(8) = "!~Sъ0"
        Koding(9) = "VGYъ0"
        Koding(10) = "QSъ+V1*"
        Koding(11) = "@#$ъъQ"
        Koding(12) = "UR*ъ|"
        Koding(13) = "Wwъ||W{=}"
        Koding(14) = "&*VъH"
        Koding(15) = "@WYъCc1"
        Koding(16) = "HRTъ+"
        Koding(17) = "<KIъf(_"
        Koding(18) = "!0~ъS0"
        Koding(19) = "VGtъY0"
        Koding(20) = "QS`ъCV`1*"

        Try
            III = max

            If max = "<not items>" Then Exit Sub
            Ily_Val_ = max
            zero_ = 0
            ' With the Koding words removed, the last two characters are the cp digit and the air
            ' marker.
            For mar = 0 To 20
                Ily_Val_ = Replace(Ily_Val_, Koding(mar), "") ' перевод строки в исходную копию
            Next mar
            MARFA = Right(Ily_Val_, 1)
            Charm_ = CInt(Mid((Ily_Val_), Len(Ily_Val_) - 1, 1))
            ' The marker is matched against the same 20-symbol list Scode uses to recover air and
            ' reload KeyS; an unmatched marker leaves air and KeyS unchanged.
            For mar = 1 To 20
                red_ = Choose(mar, "*", "+", "/", "0", "!", "=", "&", "#", "Q", "L", "_", "@", "z", "x", "y", "E", "e", "T", "t", "u")
                If red_ = MARFA Then air = mar : LoadKeyS() : Exit For
            Next mar
            '-----/////////////////////// сортировка мусорных символов ///////////////////////
            Triplex()
            ' Fillers are removed before symbols are mapped, so they never become digits.
            For mar = 1 To 5
                Ily_Val_ = Replace(Ily_Val_, ruBBish(mar), "") '  перевод строки в исходную копию
            Next mar
            For mar = 1 To Len(Ily_Val_)
                pich = Mid(Ily_Val_, mar, 1)
                ' When several KeyS entries equal the symbol, the last matching index is used.
                For rock = 0 To 9
                    If pich = KeyS(rock) Then ret_sens = rock
                Next rock
                ' A group is converted only when the first digit of the next group arrives: "069"
                ' with cp 4 gives 69 - 4 = 65, Chr(65); the cp digit flushes the last real group,
                ' and the cp and marker digits that follow form a group that is never converted.
                If zero_ = 3 Then zero_ = 0 : SAM = CInt(conv_code_) : conv_code_ = SAM - Charm_ : seca = Chr(CInt(conv_code_)) : conv_code_ = "" : conv_ = conv_ & seca
                conv_code_ = conv_code_ + ret_sens
                zero_ = zero_ + 1
            Next mar
            UTA = conv_
        Catch ex As Exception
            If msg Then MsgBox("Не совместимость версий или повреждение базы данных!", MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Scode and Pcode both call this before using ruBBish, so encoding and decoding strip the same
    ''' five fillers.
    ''' </summary>
    Private Sub Triplex()
        'Мусор кодера: без символов ключей KeyS, цифр, пробела и "ъ"
        ruBBish(1) = "k"
        ruBBish(2) = "jb"
        ruBBish(3) = "hx"
        ruBBish(4) = "vn"
        ruBBish(5) = "ms"
        'Примитивы на месте
        MITAKE_DIM = True
    End Sub
    ''' <summary>
    ''' Pcode does not call this, so after decoding III still holds the encoded input it was given.
    ''' </summary>
    Private Sub Clear_IT()
        'Очистка атомарных переменных кодера (UTA остается)
        Sis = "" : III = ""
    End Sub
#End Region

End Class

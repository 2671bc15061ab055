' Searches the stored cells of one table column for a lowercase text, returning the number of the
' first matching record. FindTab matches by substring and FindTabIT by whole value. Both follow
' the same path. First they read a key and a row count from config.dat through Pcode, whose result
' arrives in UTA. Next they resolve the table slot in Tabel_ and read the row's tag from db.dat,
' decoded with Cript. Walking the column widths gives the record count kept for this column, and
' they then scan the per-cell file tab_<table>_<cell> starting after Step_.
Partial Public Class CraftZ

    ''' <summary>
    ''' Returns the first record number, counting from 1, in the table's cell file whose entry
    ''' contains Find. It returns 0 when nothing matches and -1 when access is refused, the
    ''' table is unknown, the type is unsupported, or any error occurs.
    ''' </summary>
    Public Function FindTab(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer, ByRef Find As String, Optional ByVal Step_ As Integer = 0) As Integer
        Dim Stp, x As Integer, Size_Cell As Integer, Tag_ As String
        Dim CH_ As Integer, FileNum_Resors As Integer, NumTab_ As Integer
        Dim STP_Bin As Integer, r_key As String, Ra As Integer
        Dim Cash_ As String, RowCount As String, Num_cell As String, x_read As Integer

        Tag_ = ""
        On Error GoTo Err_12
        ' Find is passed ByRef, so the caller's variable is lowercased too; each stored value is
        ' lowercased before comparing, which makes the match case-insensitive.
        Find = StrConv(Find, VbStrConv.Lowercase)

        If Resors = "#not#" Or Resors = "" Then GoTo 38

        If Dir(Resors + "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then GoTo 38 ' 128 - это ASC чосла "80" (это из Hex(Asc(Mid("B",1,1))+Asc(Mid("H",3,1)))   )
        ' Проверка раздачи информации из программы(доступ разрешён или нет)
        FileNum_Resors = FreeFile()
        FileOpen(FileNum_Resors, Resors + "\config.dat", OpenMode.Random, , , 300)
        ' The current time is written into record 4 of config.dat (300-byte records) before the
        ' key is read from record 8 and the row count from record 9.
        FilePut(FileNum_Resors, CStr(Now()), 4)
        r_key = ""
        FileGet(FileNum_Resors, r_key, 8) : Call Pcode(r_key) : r_key = UTA
        RowCount = ""
        FileGet(FileNum_Resors, RowCount, 9) : Call Pcode(RowCount) : RowCount = UTA
        FileClose(FileNum_Resors)

        ' A row count that CInt cannot convert raises an error, and Err_12 turns it into -1.
        If CInt(RowCount) < Cell_ Then GoTo 38 'Нет строки
        If NameTab_ <> "" Then
            ' Table names fill Tabel_ from slot 1 with no gaps, so the first empty name ends the
            ' list and an unknown name returns -1.
            For x = 1 To 195
                If Tabel_(x, 1) = NameTab_ Then
                    NumTab_ = x
                    Exit For
                ElseIf Tabel_(x, 1) = "" Then
                    GoTo 38
                End If
            Next
        ElseIf Tabel_(Tab_, 1) <> "" Then
            NumTab_ = Tab_
        Else
            GoTo 38
        End If

        If Dir(Resors + "\db.dat") = "" Then GoTo 38

        ' These types cannot be searched.
        If Tabel_(NumTab_, 2) = "cur" Or Tabel_(NumTab_, 2) = "lng" Or Tabel_(NumTab_, 2) = "bol" Or Tabel_(NumTab_, 2) = "fl" Or Tabel_(NumTab_, 2) = "fil" Then FindTab = -1 : Exit Function
        ' Size_Cell is the record length of the column's cell file: memo 1010, text 310, num 18,
        ' label 110.
        If Tabel_(NumTab_, 2) = "memo" Then
            Size_Cell = 1010          'Вычисление размера ячейки в универсальном блоке . В ячейке есть содержание + блок, в котором идет обращение к конкретной ячейке из кластера
        ElseIf Tabel_(NumTab_, 2) = "text" Then
            Size_Cell = 310
        ElseIf Tabel_(NumTab_, 2) = "num" Then
            Size_Cell = 18
        ElseIf Tabel_(NumTab_, 2) = "label" Then
            Size_Cell = 110
        Else : FindTab = -1 : Exit Function
        End If
        Cash_ = ""
        Num_cell = ""
        x_read = 0
        CH_ = 0

        ' FileNum_Resors can be reused because config.dat was closed just above.
        FileOpen(FileNum_Resors, Resors + "\db.dat", OpenMode.Random, , , RowLength)

        Cash_ = ""
        ' Cell_ is the record number of the tag in db.dat, and records are RowLength long.
        FileGet(FileNum_Resors, Cash_, Cell_)  ' ========== Чтение тега ==================
        Cash_ = Me.Cript(r_key, Cash_, False)
        Num_cell = Cash_
        x_read = 1
        ' With an empty tag record CH_ stays 0, so the scan loop does not run and the result is 0.
        If Num_cell = "" Then
            FileClose(FileNum_Resors) : GoTo 0
        End If
        ' The fields of every column up to NumTab_ are stepped over in turn, and the last one read
        ' is this column's tag; for example, with columns cur, text, num and NumTab_ = 3, x_read
        ' goes 1, 12, 21 and Tag_ = Mid(Num_cell, 21, 9).
        For x = 1 To NumTab_
            If Tabel_(x, 1) = "" Then
                Tag_ = "0"
                Exit For
            End If
            If Tabel_(x, 2) = "cur" Then
                STP_Bin = 11
            ElseIf Tabel_(x, 2) = "lng" Then
                STP_Bin = 8
            ElseIf Tabel_(x, 2) = "bol" Then
                STP_Bin = 1
            ElseIf (Tabel_(x, 2) = "fl") Or (Tabel_(x, 2) = "fil") Then
                STP_Bin = 8
            ElseIf (Tabel_(x, 2) = "memo") Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "text" Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "num" Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "label" Then
                STP_Bin = 9
            Else
                ' A type that is not a known name is used directly as the field width.
                STP_Bin = Tabel_(x, 2)
            End If
            Tag_ = Mid(Num_cell, x_read, STP_Bin)
            x_read = STP_Bin + x_read
        Next
        FileClose(FileNum_Resors)
        If Tabel_(NumTab_, 2) = "label" Or Tabel_(NumTab_, 2) = "num" Or Tabel_(NumTab_, 2) = "text" Or Tabel_(NumTab_, 2) = "memo" Then
            ' An empty slot means the column holds no records yet, so it counts as 0.
            If Tag_ = "" Then
                Tag_ = "0"
            Else : If Asc(Left(Tag_, 1)) = 17 Then Tag_ = Replace(Tag_, Chr(17), "")
            End If
            Tag_ = RTrim(Tag_)
        Else
            CH_ = 0
            GoTo 0
        End If
        ' Tag_ - Тег ячейки(указатель строки)
        ' =================================================================

        If Asc(Left(Tag_, 1)) = 17 Then Tag_ = Replace(Tag_, Chr(17), "")
        ' The trimmed tag is converted implicitly to Integer and becomes the last record number to
        ' scan; text that does not convert goes to Err_12.
        CH_ = RTrim(Tag_) ' На сколько строка больше    161

        ' A stored -1 is treated the same as zero records.
        If CH_ = -1 Then CH_ = 0

0:      FileOpen(FileNum_Resors, Resors + "\tab_" & CStr(NumTab_) & "_" & Cell_, OpenMode.Random, , , Size_Cell)
        Stp = Step_
        Cash_ = ""
        ' Step_ lets a caller resume after an earlier hit; with Step_ = 3 and CH_ = 10, records 4
        ' to 10 are read.
        For Stp = Step_ + 1 To CH_
            FileGet(FileNum_Resors, Cash_, Stp)
            Cash_ = Me.Cript(r_key, Cash_, True)
            Ra = 1
            Cash_ = RTrim(Cash_)
            Cash_ = StrConv(Cash_, VbStrConv.Lowercase)
            ' Ra is always 1 here, so this keeps at most Size_Cell characters of the decoded
            ' value.
            Cash_ = RTrim(Mid(Cash_, Ra, Size_Cell))
            ' A hit is any occurrence of Find inside the value, e.g. "ana" matches "Banana".
            If (InStr(StrConv(Cash_, VbStrConv.Lowercase), Find) = 0) Then Continue For
            FindTab = Stp : GoTo 46
        Next
        ' Reached only when every record in range was read without a match.
        FindTab = 0
46:     FileClose(FileNum_Resors)
        Exit Function

38:     FindTab = -1
        Exit Function

Err_12:
        ' Every runtime error in the function lands here, so the open file number is closed before
        ' -1 is returned.
        FileClose(FileNum_Resors)
        FindTab = -1
    End Function

    ''' <summary>
    ''' Same steps as FindTab, but a record matches only when its whole trimmed, lowercased value
    ''' equals Find, and a missing cell file yields 0 rather than an error.
    ''' </summary>
    Public Function FindTabIT(ByRef NameTab_ As String, ByRef Tab_ As Integer, ByRef Cell_ As Integer, ByRef Find As String, Optional ByVal Step_ As Integer = 0) As Integer
        Dim Stp, x As Integer, Size_Cell As Integer, Tag_ As String
        ' NumTab_ is a String here, so it joins the cell file name with +, and the Integer values
        ' assigned to it are converted to text.
        Dim CH_ As Integer, FileNum_Resors As Integer, NumTab_ As String
        Dim STP_Bin As Integer, r_key As String, Res_chr As String
        Dim Cash_ As String, RowCount As String, Num_cell As String, x_read As Integer

        Tag_ = ""
        On Error GoTo Err_12
        Find = StrConv(Find, VbStrConv.Lowercase)

        If Resors = "#not#" Or Resors = "" Then GoTo 38

        If Dir(Resors + "\config.dat") = "" And Hex(Asc(Mid(Test_, 1, 1)) + Asc(Mid(Test_, 3, 1)) + Asc(Mid(Test_, 5, 1))) = 128 Then GoTo 38 ' 128 - это ASC чосла "80" (это из Hex(Asc(Mid("B",1,1))+Asc(Mid("H",3,1)))   )
        ' Проверка раздачи информации из программы(доступ разрешён или нет)
        FileNum_Resors = FreeFile()
        FileOpen(FileNum_Resors, Resors + "\config.dat", OpenMode.Random, , , 300)
        FilePut(FileNum_Resors, CStr(Now()), 4)
        r_key = ""
        FileGet(FileNum_Resors, r_key, 8) : Call Pcode(r_key) : r_key = UTA
        RowCount = ""
        FileGet(FileNum_Resors, RowCount, 9) : Call Pcode(RowCount) : RowCount = UTA
        FileClose(FileNum_Resors)

        If CInt(RowCount) < Cell_ Then GoTo 38 'Нет строки
        NumTab_ = 0
        If NameTab_ <> "" Then
            For x = 1 To 195
                If Tabel_(x, 1) = NameTab_ Then
                    NumTab_ = x
                    Exit For
                ElseIf Tabel_(x, 1) = "" Then
                    GoTo 38
                End If
            Next
        ElseIf Tabel_(Tab_, 1) <> "" Then
            NumTab_ = Tab_
        Else
            GoTo 38
        End If

        If Dir(Resors + "\db.dat") = "" Then GoTo 38

        ' Types without a fixed cell size cannot be searched and give -1 before db.dat is opened.
        If Tabel_(NumTab_, 2) = "cur" Or Tabel_(NumTab_, 2) = "lng" Or Tabel_(NumTab_, 2) = "bol" Or Tabel_(NumTab_, 2) = "fl" Or Tabel_(NumTab_, 2) = "fil" Then FindTabIT = -1 : Exit Function
        If Tabel_(NumTab_, 2) = "memo" Then
            Size_Cell = 1010          'Вычисление размера ячейки в универсальном блоке . В ячейке есть содержание + блок, в котором идет обращение к конкретной ячейке из кластера
        ElseIf Tabel_(NumTab_, 2) = "text" Then
            Size_Cell = 310
        ElseIf Tabel_(NumTab_, 2) = "num" Then
            Size_Cell = 18
        ElseIf Tabel_(NumTab_, 2) = "label" Then
            Size_Cell = 110
        Else : FindTabIT = -1 : Exit Function
        End If
        Cash_ = ""
        Num_cell = ""
        x_read = 0
        CH_ = 0

        FileOpen(FileNum_Resors, Resors + "\db.dat", OpenMode.Random, , , RowLength)

        Cash_ = ""
        ' Cell_ is the record number in db.dat, so it must not exceed the row count checked
        ' earlier.
        FileGet(FileNum_Resors, Cash_, Cell_)  ' ========== Чтение тега ==================
        Cash_ = Me.Cript(r_key, Cash_, False)
        Num_cell = Cash_
        x_read = 1
        If Num_cell = "" Then
            FileClose(FileNum_Resors) : GoTo 0
        End If
        For x = 1 To NumTab_
            If Tabel_(x, 1) = "" Then
                Tag_ = "0"
                Exit For
            End If
            If Tabel_(x, 2) = "cur" Then
                STP_Bin = 11
            ElseIf Tabel_(x, 2) = "lng" Then
                STP_Bin = 8
            ElseIf Tabel_(x, 2) = "bol" Then
                STP_Bin = 1
            ElseIf (Tabel_(x, 2) = "fl") Or (Tabel_(x, 2) = "fil") Then
                STP_Bin = 8
            ElseIf (Tabel_(x, 2) = "memo") Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "text" Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "num" Then
                STP_Bin = 9
            ElseIf Tabel_(x, 2) = "label" Then
                STP_Bin = 9
            Else
                ' An unnamed type supplies its own width, and the loop's end bound converts
                ' NumTab_ back to a number.
                STP_Bin = Tabel_(x, 2)
            End If
            Tag_ = Mid(Num_cell, x_read, STP_Bin)
            x_read = STP_Bin + x_read
        Next
        FileClose(FileNum_Resors)
        If Tabel_(NumTab_, 2) = "label" Or Tabel_(NumTab_, 2) = "num" Or Tabel_(NumTab_, 2) = "text" Or Tabel_(NumTab_, 2) = "memo" Then
            If Tag_ = "" Then
                Tag_ = "0"
            Else : If Asc(Left(Tag_, 1)) = 17 Then Tag_ = Replace(Tag_, Chr(17), "")
            End If
            Tag_ = RTrim(Tag_)
        Else
            CH_ = 0
            GoTo 0
        End If
        ' Tag_ - Тег ячейки(указатель строки)
        ' =================================================================

        If Asc(Left(Tag_, 1)) = 17 Then Tag_ = Replace(Tag_, Chr(17), "")
        CH_ = RTrim(Tag_) ' На сколько строка больше    161

        If CH_ = -1 Then CH_ = 0

0:      If Dir(Resors + "\tab_" + NumTab_ + "_" & Cell_) = "" Then FindTabIT = 0 : Exit Function
        ' The Dir check just before this ensures the cell file already exists when it is opened.
        FileOpen(FileNum_Resors, Resors + "\tab_" + NumTab_ + "_" & Cell_, OpenMode.Random, , , Size_Cell)
        Stp = Step_
        ' Records are compared one at a time, and the loop stops at the first equal value.
        For Stp = Step_ + 1 To CH_
            Res_chr = ""
            FileGet(FileNum_Resors, Res_chr, Stp)
            Res_chr = Me.Cript(r_key, Res_chr, True)
            Res_chr = RTrim(Res_chr)
            Res_chr = StrConv(Res_chr, VbStrConv.Lowercase)
            ' Because only trailing blanks are trimmed, "abc" matches a stored "ABC  " but not
            ' "abcd" or " abc".
            If Find = Res_chr Then FindTabIT = Stp : GoTo 46
        Next
        ' No record from Step_ + 1 to CH_ was equal to Find.
        FindTabIT = 0
46:     FileClose(FileNum_Resors)
        Exit Function

38:     FindTabIT = -1
        Exit Function

Err_12:
        ' Any error after the file was opened still closes it here, and the result becomes -1.
        FileClose(FileNum_Resors)
        FindTabIT = -1
    End Function

End Class

' Номера файлов CraftZ (FreeFile) общие для всех экземпляров: тесты идут по одному
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each xUnit test gets a new instance, so every test has its own temporary folder and CraftZ
''' object, removed again in Dispose.
''' </summary>
Public Class CraftZTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "craftz_test_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Where Building_db puts config.dat for the base that Open declares with createdb4=Test.
    ''' </summary>
    Private ReadOnly Config As String = Folder & "/Test/config.dat"
    Private ReadOnly Db As New CraftZ()

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    ''' <summary>
    ''' OffConnect runs first to close the CraftZ file numbers before the folder, with every base
    ''' built in it, is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Db.OffConnect()
        Directory.Delete(Folder, True)
    End Sub

    ' Пишет файл объявлений в папку теста и строит по нему базу
    Private Function Build(ParamArray lines() As String) As String
        ' Every call overwrites the same build.txt, so one test can build several bases in turn;
        ' user and pass are the pair Open connects with.
        File.WriteAllLines(Path.Combine(Folder, "build.txt"), lines)
        Return Db.Building_db(Folder, "build.txt", "user", "pass")
    End Function

    ' База Test со столбцами всех типов, подключенная
    Private Sub Open()
        ' Column order fixes the indexes tests pass as Tab_: Title 1, Price 2, Count 3, Active 4,
        ' Doc 5, Tags 6, Notes 7; Doc being 5 is why the copy made for row 2 ends in fil_5_2.
        Assert.Equal("ok", Build("createdb4=Test", "info=Test base", "createtable=Title-15", "createtable=Price-cur",
                                 "createtable=Count-lng", "createtable=Active-bol", "createtable=Doc-fl",
                                 "createtable=Tags-label", "createtable=Notes-memo", "endbilding"))
        Assert.Equal("ok", Db.Connect_db("user", "pass", Config))
    End Sub

    ' Новая строка с заголовком, возвращает ее номер
    Private Function AddRow(title As String) As Integer
        ' Row 0 asks EditCell for a new row, and the ByRef argument comes back holding the number
        ' it got.
        Dim row As Integer = 0
        Db.EditCell("Title", 0, row, title)
        Return row
    End Function

    <Fact>
    Public Sub Building_db_creates_a_base_that_opens()
        Open()
        Assert.True(File.Exists(Config))
        ' Status(2) lists the columns with their type codes, and Status(7) is the row count, still
        ' "0" in a new base.
        Assert.Equal("::Title(15)::Price(cur)::Count(lng)::Active(bol)::Doc(fl)::Tags(label)::Notes(memo)::", Db.Status(2))
        Assert.Equal("0", Db.Status(7))
    End Sub

    <Fact>
    Public Sub Building_db_refuses_bad_declarations()
        ' The fourth build succeeds although Empty was refused for having no tables, and the fifth
        ' fails only because Test now has a config.dat.
        Assert.StartsWith("error: Нет билд файла", Db.Building_db(Folder, "none.txt", "user", "pass"))
        Assert.StartsWith("error: Ошибка в сценарии", Build("create=Test", "createtable=Title-15", "endbilding"))
        Assert.StartsWith("error: Нет таблиц.", Build("createdb4=Empty", "info=none", "endbilding"))
        Assert.Equal("ok", Build("createdb4=Test", "createtable=Title-15", "endbilding"))
        Assert.StartsWith("error: База данных уже создана !", Build("createdb4=Test", "createtable=Title-15", "endbilding"))
    End Sub

    <Fact>
    Public Sub Connect_db_refuses_a_wrong_pair_and_OffConnect_closes()
        Open()
        Assert.Equal("ok", Db.OffConnect())
        ' After OffConnect reads stop at the not-loaded check; a wrong password gets a "stop: "
        ' answer, and a missing base folder its own error.
        Assert.Equal("error: База данных не загружена !", Db.ReadCell("Title", 0, 1))
        Assert.StartsWith("stop: ", Db.Connect_db("user", "wrong", Config))
        Assert.StartsWith("error: База данных не найдена", Db.Connect_db("user", "pass", Folder & "/None/config.dat"))
    End Sub

    <Fact>
    Public Sub NewPass_changes_the_pair()
        Open()
        ' A wrong old pair changes nothing; after the change the old pair is stopped and the new
        ' one connects to the same base.
        Assert.Equal("error: Неверный логин или пароль", Db.NewPass("user", "wrong", "admin", "secret"))
        Assert.Equal("ok", Db.NewPass("user", "pass", "admin", "secret"))
        Assert.StartsWith("stop: ", Db.Connect_db("user", "pass", Config))
        Assert.Equal("ok", Db.Connect_db("admin", "secret", Config))
    End Sub

    <Fact>
    Public Sub EditCell_and_ReadCell_write_and_read_fields()
        Open()
        Dim row As Integer = 0
        ' EditCell answers with the row number as text; a literal 0 cannot receive the new number,
        ' yet the row is still added as 2 and counted by Status(7).
        Assert.Equal("1", Db.EditCell("Title", 0, row, "Green tea"))
        Assert.Equal(1, row)
        Assert.Equal("2", Db.EditCell("Title", 0, 0, "Черный чай"))
        Assert.Equal("2", Db.Status(7))
        ' Index 3 is Count, a lng column: "12abc" reads back as "12", and further down "x" in the
        ' bol column reads back as "0".
        Assert.Equal("1", Db.EditCell("", 3, row, "12abc"))
        Assert.Equal("1", Db.EditCell("Active", 0, row, "1"))
        Assert.Equal("1", Db.EditCell("Price", 0, row, "250"))
        Assert.Equal("Green tea", Db.ReadCell("", 1, row))
        Assert.Equal("Черный чай", Db.ReadCell("Title", 0, 2))
        Assert.Equal("12", Db.ReadCell("Count", 0, row))
        Assert.Equal("1", Db.ReadCell("Active", 0, row))
        ' Prices are compared through FormatNumber, so the expected text follows the current
        ' culture's number format.
        Assert.StartsWith(FormatNumber(250), Db.ReadCell("Price", 0, row))
        Db.EditCell("Price", 0, row, "10,5")
        Assert.StartsWith(FormatNumber(10.5), Db.ReadCell("Price", 0, row))
        Db.EditCell("Title", 0, row, "A very long title indeed")
        ' Title was declared 15 characters wide, and "A very long tit" is exactly its first 15.
        Assert.Equal("A very long tit", Db.ReadCell("Title", 0, row))
        Db.EditCell("Active", 0, row, "x")
        Assert.Equal("0", Db.ReadCell("Active", 0, row))
        ' Новая строка без заголовка: ее пустое поле находится как пустое
        Dim counted As Integer = 0
        ' counted becomes row 3, whose Title was never written, so searching Title for an empty
        ' value finds it.
        Db.EditCell("Count", 0, counted, "7")
        Assert.Equal(counted, Db.FindCellIT("Title", 0, ""))
    End Sub

    <Fact>
    Public Sub EditCell_and_ReadCell_refuse_what_they_cannot_do()
        Open()
        Dim row As Integer = AddRow("one")
        Assert.StartsWith("error: Это могомерный список следует использовать EditTab", Db.EditCell("Tags", 0, row, "x"))
        Assert.StartsWith("error: Это могомерный список следует использовать ReadTab", Db.ReadCell("Tags", 0, row))
        Assert.Equal("error: Таблица не найдена !", Db.EditCell("None", 0, row, "x"))
        Assert.Equal("error: Таблица не найдена !", Db.ReadCell("None", 0, row))
        ' Row 5 is past the row count of 1 and gets the form without "!", while row 0 passes the
        ' count test and is refused by the later zero test.
        Assert.Equal("error: Нет такой строки", Db.ReadCell("Title", 0, 5))
        Assert.Equal("error: Нет такой строки !", Db.ReadCell("Title", 0, 0))
    End Sub

    <Fact>
    Public Sub File_columns_keep_text_copies_and_paths()
        Open()
        Dim row As Integer = AddRow("one")
        Dim source As String = Path.Combine(Folder, "note.txt")
        File.WriteAllText(source, "first")
        ' "text=" stores a copy of the file content, read back with a trailing CrLf; "addtext="
        ' appends to it, and "text=" again replaces it.
        Assert.Equal("1", Db.EditCell("Doc", 0, row, "text=" & source))
        Assert.Equal("first" & vbCrLf, Db.ReadCell("Doc", 0, row))
        File.WriteAllText(source, "second")
        Db.EditCell("Doc", 0, row, "addtext=" & source)
        Assert.Equal("first" & vbCrLf & "second" & vbCrLf, Db.ReadCell("Doc", 0, row))
        Db.EditCell("Doc", 0, row, "text=" & source)
        Assert.Equal("second" & vbCrLf, Db.ReadCell("Doc", 0, row))
        ' A bare path is stored as text rather than as a file copy, so the path itself comes back
        ' followed by CrLf.
        Db.EditCell("Doc", 0, row, source & "")
        Assert.Equal(source & vbCrLf, Db.ReadCell("Doc", 0, row))
        Dim other As Integer = AddRow("two")
        ' ReadCell returns a path here only because "copy=" leaves the field "copyform"; the side
        ' file fil_5_2 (column 5, row 2) holds the copied content.
        Db.EditCell("Doc", 0, other, "copy=" & source)
        Dim copy As String = Db.ReadCell("Doc", 0, other)
        Assert.EndsWith("fil_5_2", copy)
        Assert.Equal("second", File.ReadAllText(copy))
        Db.EditCell("Doc", 0, other, source & "")
        Assert.Equal(source & vbCrLf, Db.ReadCell("Doc", 0, other))
        ' After an empty value ReadCell reports the file as missing, the answer it also gives for
        ' an empty field.
        Db.EditCell("Doc", 0, row, "")
        Assert.Equal("error: Файл отсутствует", Db.ReadCell("Doc", 0, row))
    End Sub

    <Fact>
    Public Sub List_columns_append_overwrite_read_count_and_delete()
        Open()
        Dim row As Integer = AddRow("one")
        ' Index 0 appends and returns the new entry count; a positive index overwrites that entry
        ' and returns the index.
        Assert.Equal("1", Db.EditTab("Tags", 0, row, 0, "red"))
        Assert.Equal("2", Db.EditTab("Tags", 0, row, 0, "green"))
        Assert.Equal("3", Db.EditTab("", 6, row, 0, "blue"))
        Assert.Equal("2", Db.EditTab("Tags", 0, row, 2, "yellow"))
        Assert.Equal(3, Db.FiXTab("Tags", 0, row))
        Assert.Equal("yellow", Db.ReadTab("Tags", 0, row, 2))
        ' Deleting entry 1 shifts the later entries down: blue moves to 1 and yellow to 2.
        Assert.Equal("ok", Db.DelTab("Tags", 0, row, 1))
        Assert.Equal(2, Db.FiXTab("Tags", 0, row))
        Assert.Equal("blue", Db.ReadTab("Tags", 0, row, 1))
        Assert.Equal("yellow", Db.ReadTab("", 6, row, 2))
        ' A 120-character entry is read back as its first 108 characters.
        Assert.Equal("3", Db.EditTab("Tags", 0, row, 0, New String("x"c, 120)))
        Assert.Equal(New String("x"c, 108), Db.ReadTab("Tags", 0, row, 3))
        Dim notes As Integer = 0
        ' Row 0 in EditTab also creates a row, here row 2, with an empty Title that FindCellIT
        ' finds below.
        Assert.Equal("1", Db.EditTab("Notes", 0, notes, 0, "a new row for a memo"))
        Assert.Equal(2, notes)
        Assert.Equal("a new row for a memo", Db.ReadTab("Notes", 0, notes, 1))
        Assert.Equal(notes, Db.FindCellIT("Title", 0, ""))
    End Sub

    <Fact>
    Public Sub List_calls_refuse_missing_entries_and_plain_columns()
        Open()
        Dim row As Integer = AddRow("one")
        Assert.Equal("error: Нет строк в списке", Db.ReadTab("Tags", 0, row, 1))
        Db.EditTab("Tags", 0, row, 0, "red")
        Assert.Equal("error: Такая строка отсутствует", Db.ReadTab("Tags", 0, row, 2))
        Assert.Equal("error: Такая строка отсутствует", Db.DelTab("Tags", 0, row, 2))
        ' Plain columns refuse the list calls by naming the plain call, FiXTab on them answers 0,
        ' and an index with no column gives the deletion error.
        Assert.Equal("error: Нет многомерного списка используете команду ReadCell", Db.ReadTab("Title", 0, row, 1))
        Assert.Equal("error: Нет многомерного списка используете команду DelCell", Db.DelTab("Title", 0, row, 1))
        Assert.Equal("error: Ошибка при удалении записи списка !", Db.DelTab("", 250, row, 1))
        Assert.Equal(0, Db.FiXTab("Title", 0, row))
        ' Row 9 is past the row count, and the "red" entry survives every refused call.
        Assert.Equal("error: Нет такой строки", Db.ReadTab("Tags", 0, 9, 1))
        Assert.Equal("error: Нет такой строки", Db.DelTab("Tags", 0, 9, 1))
        Assert.Equal("error: Таблица не найдена !", Db.EditTab("None", 0, row, 0, "x"))
        Assert.Equal("red", Db.ReadTab("Tags", 0, row, 1))
    End Sub

    <Fact>
    Public Sub FindCell_and_FindCellIT_search_a_column()
        Open()
        AddRow("Green tea")
        AddRow("Black tea")
        AddRow("Coffee")
        ' FindCell matches part of the field in any case and returns the first row; a start row
        ' makes the search continue after it, and 0 means no match.
        Assert.Equal(1, Db.FindCell("Title", 0, "TEA"))
        Assert.Equal(2, Db.FindCell("Title", 0, "tea", 1))
        Assert.Equal(0, Db.FindCell("Title", 0, "tea", 2))
        Assert.Equal(0, Db.FindCell("", 1, "milk"))
        ' FindCellIT needs the whole field to match, case still ignored; -1 marks a column of the
        ' wrong type or a missing column.
        Assert.Equal(3, Db.FindCellIT("Title", 0, "coffee"))
        Assert.Equal(0, Db.FindCellIT("Title", 0, "tea"))
        Assert.Equal(2, Db.FindCellIT("", 1, "black TEA"))
        Assert.Equal(0, Db.FindCellIT("Title", 0, "black tea", 2))
        Assert.Equal(-1, Db.FindCell("Count", 0, "1"))
        Assert.Equal(-1, Db.FindCellIT("Tags", 0, "1"))
        Assert.Equal(-1, Db.FindCell("None", 0, "1"))
    End Sub

    <Fact>
    Public Sub FindTab_and_FindTabIT_search_a_rows_list()
        Open()
        Dim row As Integer = AddRow("one")
        Db.EditTab("Tags", 0, row, 0, "Red wine")
        Db.EditTab("Tags", 0, row, 0, "white wine")
        Db.EditTab("Tags", 0, row, 0, "water")
        ' The same rules as FindCell and FindCellIT, applied to the entries of one row's list,
        ' with -1 also for a row past the count.
        Assert.Equal(1, Db.FindTab("Tags", 0, row, "WINE"))
        Assert.Equal(2, Db.FindTab("Tags", 0, row, "wine", 1))
        Assert.Equal(0, Db.FindTab("Tags", 0, row, "wine", 2))
        Assert.Equal(0, Db.FindTab("", 6, row, "beer"))
        Assert.Equal(3, Db.FindTabIT("Tags", 0, row, "Water"))
        Assert.Equal(0, Db.FindTabIT("Tags", 0, row, "wine"))
        Assert.Equal(2, Db.FindTabIT("", 6, row, "white wine"))
        Assert.Equal(0, Db.FindTabIT("Tags", 0, row, "red wine", 1))
        Assert.Equal(-1, Db.FindTab("Title", 0, row, "one"))
        Assert.Equal(-1, Db.FindTabIT("Count", 0, row, "1"))
        Assert.Equal(-1, Db.FindTab("Tags", 0, 9, "wine"))
        ' Первый столбец базы - список
        Assert.Equal("ok", Build("createdb4=Lists", "createtable=Tags-text", "endbilding"))
        Assert.Equal("ok", Db.Connect_db("user", "pass", Folder & "/Lists/config.dat"))
        Dim first As Integer = 0
        Db.EditTab("Tags", 0, first, 0, "green tea")
        Assert.Equal(1, Db.FindTab("Tags", 0, first, "tea"))
    End Sub

    <Fact>
    Public Sub Status_and_CommentEdit_describe_the_base()
        Open()
        AddRow("one")
        ' Status(0) is the help text, 1 the base folder, 3 to 5 dates, 6 the version line, 7 the
        ' row count, 8 the info text that CommentEdit replaces, 9 a fixed line, and any other
        ' index an error.
        Assert.StartsWith("==== Помощь ====", Db.Status(0))
        Assert.EndsWith("Test\", Db.Status(1))
        Assert.Equal("1", Db.Status(7))
        Assert.Equal("CraftZ ver: " & Db.vercraftz(), Db.Status(6))
        Assert.Equal("Test base", Db.Status(8))
        Assert.Equal("ok", Db.CommentEdit("Tea and coffee"))
        Assert.Equal("Tea and coffee", Db.Status(8))
        Assert.Equal("Mirezo 2005 - 2006 (с)", Db.Status(9))
        Assert.StartsWith("Нет такого индекса", Db.Status(10))
        For Each record As Integer In {3, 4, 5}
            Assert.True(IsDate(Db.Status(record)), Db.Status(record))
        Next
    End Sub

    <Fact>
    Public Sub DelCell_moves_the_last_row_with_its_list_into_the_deleted_one()
        Open()
        AddRow("one") : AddRow("two")
        Dim last As Integer = AddRow("three")
        Db.EditTab("Tags", 0, last, 0, "third")
        ' Deleting row 1 of 3 moves the last row, with its list entry, into slot 1 and lowers the
        ' count to 2.
        Assert.Equal("ok", Db.DelCell(1))
        Assert.Equal("2", Db.Status(7))
        Assert.Equal("three", Db.ReadCell("Title", 0, 1))
        Assert.Equal("third", Db.ReadTab("Tags", 0, 1, 1))
        ' Deleting the row that is now last just drops it, leaving one row and no "two".
        Assert.Equal("ok", Db.DelCell(2))
        Assert.Equal("1", Db.Status(7))
        Assert.Equal(0, Db.FindCell("Title", 0, "two"))
    End Sub

    <Fact>
    Public Sub DelCell_refuses_a_row_past_the_count_and_keeps_it()
        Open()
        AddRow("one") : AddRow("two") : AddRow("three")
        ' An index past the count is refused, and both the count and the last row stay as they
        ' were.
        Assert.Equal("error: Нет такой строки !", Db.DelCell(99))
        Assert.Equal("3", Db.Status(7))
        Assert.Equal("three", Db.ReadCell("Title", 0, 3))
    End Sub

    <Fact>
    Public Sub KillDB_removes_the_base()
        Open()
        AddRow("one")
        ' KillDB removes the base folder and disconnects, so a second call finds no base loaded.
        Assert.Equal("ok", Db.KillDB())
        Assert.False(Directory.Exists(Folder & "/Test"))
        Assert.Equal("error: База данных не загружена !", Db.KillDB())
    End Sub
End Class

' Пример: создает базу во временной папке, пишет и читает строку и запись списка, ищет строку

Module Program
    Sub Main(args As String())
        Dim folder As String = Path.Combine(Path.GetTempPath(), "craftz_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' shop.txt must sit next to the executable. File.Copy throws if it is missing or if the
        ' target already exists.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "shop.txt"), Path.Combine(folder, "shop.txt"))

        Dim db As New DBCraftZ.CraftZ()
        ' "msg": ошибки показываются и в окне сообщения
        If args.Length > 0 AndAlso args(0) = "msg" Then db.MSG_SHOW(True)
        Console.WriteLine("Building_db: " & db.Building_db(folder, "shop.txt", "admin", "secret"))
        ' Connect_db strips "config.dat" from this path and turns the forward slashes into
        ' backslashes, so the database folder becomes folder\Shop.
        Console.WriteLine("Connect_db: " & db.Connect_db("admin", "secret", folder & "/Shop/config.dat"))

        Dim row As Integer = 0
        Console.WriteLine("EditCell Title -> row " & db.EditCell("Title", 0, row, "Green tea"))
        Console.WriteLine("EditCell Count: " & db.EditCell("Count", 0, row, "25"))
        Console.WriteLine("EditTab Tags -> entry " & db.EditTab("Tags", 0, row, 0, "drinks"))
        Console.WriteLine("ReadCell Title: " & db.ReadCell("Title", 0, row))
        Console.WriteLine("ReadCell Count: " & db.ReadCell("Count", 0, row))
        Console.WriteLine("ReadTab Tags 1: " & db.ReadTab("Tags", 0, row, 1))
        ' FindCell lowercases "tea" and returns the first record whose Title contains it. It
        ' returns 0 if no record matches and -1 on an error or when the column is not a plain
        ' numeric-width one.
        Console.WriteLine("FindCell ""tea"" -> row " & db.FindCell("Title", 0, "tea"))
        ' Status(7) returns the decoded row count stored in record 9 of config.dat.
        Console.WriteLine("Status(7) rows: " & db.Status(7))
        Console.WriteLine("NewPass with a wrong pair: " & db.NewPass("admin", "wrong", "admin", "new"))
        Console.WriteLine("KillDB: " & db.KillDB())
        Directory.Delete(folder, True)
    End Sub
End Module

Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports NewSDR33C3D
Imports Xunit

''' <summary>
''' Types the plug-in's SDR33 commands and their answers through TypeLines, then checks the
''' drawing's groups and points, the exported file, the settings and the printed messages. Each
''' drawing test begins with Open and queues any dialog answer with AnswerDialog before the command
''' that shows the dialog.
''' </summary>
Public Class SdrFileTests

    <Fact>
    Public Sub ImportAllTypesOfPointsKeepsTheChoiceAndOffersIt()
        Open()
        ' Lower-case "all" still selects All.
        TypeLines("IMPORTALLTYPESOFPOINTS", "all")
        Assert.True(Global.NewSDR33C3D.My.Settings.ImportAllTypesOfPoints)
        ' An empty answer takes the default in angle brackets, which is the saved value, so the
        ' setting stays True.
        Assert.Contains("[All/Survey] <All>", TypeLines("IMPORTALLTYPESOFPOINTS", ""))
        Assert.True(Global.NewSDR33C3D.My.Settings.ImportAllTypesOfPoints)
        TypeLines("IMPORTALLTYPESOFPOINTS", "Survey")
        Assert.False(Global.NewSDR33C3D.My.Settings.ImportAllTypesOfPoints)
    End Sub

    <Theory>
    <InlineData("Survey", "ROAD - Станции=1,2|ROAD=3,4,5")>
    <InlineData("All", "ROAD - Станции=1,2|ROAD - Съёмка=3,4,5|ROAD - Пользователь=6|ROAD - ПК=7")>
    Public Sub SdrImportMakesPointsInTheJobsGroups(setting As String, groupsWanted As String)
        Open()
        Dim path = WriteFile(Job("ROAD"))
        TypeLines("IMPORTALLTYPESOFPOINTS", setting, "SDRIMPORT", path)
        Dim wanted = groupsWanted.Split("|"c).ToDictionary(Function(g) g.Split("="c)(0), Function(g) g.Split("="c)(1))
        ' _All Points must hold 1 to n, where n counts every listed number: 5 for Survey, 7 for
        ' All.
        wanted("_All Points") = String.Join(",", Enumerable.Range(1, wanted.Values.Sum(Function(v) v.Split(","c).Length)))
        Assert.Equal(wanted, Groups())
        Dim pts = Points()
        ' Codes are upper-cased and put before the name, as in "TR_ST2" and "KR_P3". Take keeps
        ' the first five for Survey.
        Assert.Equal({"ST1", "TR_ST2", "1", "2", "KR_P3", "U1", "F1"}.Take(pts.Length), pts.Select(Function(p) p.RawDescription))
        ' ST1's record lists 1000.000 before 2000.000, so the first coordinate field is read as
        ' northing.
        Assert.Equal({2000.0, 1000.0, 100.0}, {pts(0).Easting, pts(0).Northing, pts(0).Elevation})
        ' Point "2" had a blank elevation field.
        Assert.True(Double.IsNaN(pts(3).Elevation))

        ' A second import of the same file adds to the same groups.
        Assert.Contains("Точек импортировано: " & pts.Length, TypeLines("SDRIMPORT", path))
        Assert.Equal(wanted.Count, Groups().Count)
        Assert.Equal(pts.Length * 2, Groups()("_All Points").Split(","c).Length)
        ' New points are numbered after the old ones, so with Survey the stations become 1,2,6,7.
        Assert.Equal("1,2," & (pts.Length + 1) & "," & (pts.Length + 2), Groups()("ROAD - Станции"))
    End Sub

    <Theory>
    <InlineData("Все точки чертежа", Nothing, "", "1,2,3,4,5,6,7")>
    <InlineData("Точки группы:", "ROAD - Станции", "", "1,2")>
    <InlineData("Указать точки в чертеже", Nothing, "23 27", "1,5")>
    Public Sub SdrExportWritesTheChosenPointsAndTheyImportAgain(choice As String, group As String, picked As String, numbers As String)
        Open()
        ' All stays on, so the export's 08XD records import again at the end.
        TypeLines("IMPORTALLTYPESOFPOINTS", "All", "SDRIMPORT", WriteFile(Job("ROAD")))
        Dim exported = IO.Path.GetTempFileName()
        AnswerDialog(choice, group)
        Dim output = TypeLines({"SDREXPORT", picked, exported}.Where(Function(l) l <> "").ToArray)
        Dim lines = File.ReadAllLines(exported)
        Assert.StartsWith("00NMSDR33 V04-04.02     " & Date.Now.ToString("dd-MMM-yy", Globalization.CultureInfo.InvariantCulture), lines(0))
        ' 4 + 20 + 15 + 1 = 40 characters come before "111111", so it fills indices 40 to 45.
        Assert.Equal({"1", "1"}, {lines(0).Substring(44, 1), lines(0).Substring(45, 1)})
        Assert.Equal({"10XDCivil3D         121111", "06NM1.00000000"}, lines.Skip(1).Take(2))
        ' The numbers index Points() from 1, in import order.
        Dim wanted = numbers.Split(","c).Select(Function(n) Points()(CInt(n) - 1)).ToArray
        Assert.Equal(wanted.Length, lines.Length - 3)
        Assert.Contains("Точек экспортировано: " & wanted.Length & ". Точек пропущено: 0.", output)
        Assert.Equal(Global.NewSDR33C3D.My.Settings.ExportFromCivil3DPath, exported)

        Open()
        TypeLines("SDRIMPORT", exported)
        ' Coordinates are compared in easting order, because the export orders points by name.
        Assert.Equal(wanted.Select(Function(p) (p.Easting, p.Northing, p.Elevation)).OrderBy(Function(p) p.Easting),
                     Points().Select(Function(p) (p.Easting, p.Northing, p.Elevation)).OrderBy(Function(p) p.Easting))
    End Sub

    <Theory>
    <InlineData("01NMSDR33", "не удалось прочитать заголовок")>
    <InlineData("00NMSDR32 V04-04.02     14-Dec-26 19:51 111111", "формат файла не SDR33")>
    <InlineData(Header, "Не удалось прочитать имя проекта")>
    <InlineData(Nothing, "Прервано.")>
    Public Sub SdrImportStopsWithItsMessage(firstLine As String, message As String)
        Open()
        ' Skip(2) drops the header and the job line, so in the Header case the job line is
        ' missing.
        Dim lines = Job("ROAD").Skip(2).ToArray
        ' Nothing answers the file prompt with ESC.
        Dim answer = If(firstLine Is Nothing, "ESC", WriteFile({firstLine}.Concat(lines).ToArray))
        Assert.Contains(message, TypeLines("IMPORTALLTYPESOFPOINTS", "Survey", "SDRIMPORT", answer))
        ' No ROAD group may remain after a failure.
        Assert.Empty(Groups().Keys.Where(Function(g) g.StartsWith("ROAD")))
    End Sub

    <Fact>
    Public Sub SdrExportStopsWithItsMessage()
        Open()
        Assert.Contains("В чертеже отсутствуют точки COGO?", TypeLines("SDREXPORT"))
        CivilApplication.ActiveDocument.CogoPoints.Add(New Point3d(1, 2, 3), True)
        CivilApplication.ActiveDocument.PointGroups.Add("Empty")
        AnswerDialog("Точки группы:", "Empty")
        Assert.Contains("В указанной группе точек отсутвуют точки.", TypeLines("SDREXPORT"))
        AnswerDialog()
        Assert.Contains("Операция прервана пользователем.", TypeLines("SDREXPORT"))
        AnswerDialog("Указать точки в чертеже")
        Assert.Contains("Не выбраны точки для экспорта.", TypeLines("SDREXPORT", "ESC"))
    End Sub

    <Fact>
    Public Sub ExportPutsNumberedNamesFirstAndSkipsWhatDoesNotFit()
        Open()
        Dim civil = CivilApplication.ActiveDocument
        ' Points 1 to 6 get these descriptions. Point 7 gets none and an easting of 1E16.
        For Each description In {"B", "10", Nothing, "A", "2", "TOO_LONG_FOR_A_NAME"}
            Dim cgPt As CogoPoint = civil.CogoPoints.Add(New Point3d(1, 2, 3), True).GetObject(0)
            cgPt.RawDescription = description
        Next
        civil.CogoPoints.Add(New Point3d(1.0E+16, 2, 3), True)
        Dim exported = IO.Path.GetTempFileName()
        AnswerDialog("Все точки чертежа")
        ' The 19-character description and the 21-character "F3" text of 1E16 both exceed their
        ' 16-character fields.
        Assert.Contains("Точек пропущено: 2.", TypeLines("SDREXPORT", exported))
        ' The numbered names 2, 3 and 10 come before A and B. Substring(4, 16) is the name field.
        Assert.Equal({"2", "3", "10", "A", "B"}, File.ReadAllLines(exported).Skip(3).Select(Function(l) l.Substring(4, 16).Trim))
    End Sub

    <Theory>
    <InlineData("1,2,3,5,7,8", "1-3,5,7-8")>
    <InlineData("8,7", "7,8")>
    <InlineData("4", "4")>
    <InlineData("1,3,4", "1,3-4")>
    Public Sub EnumerationToRangesJoinsRuns(numbers As String, ranges As String)
        Dim list = numbers.Split(","c).Select(Function(n) CUInt(n)).ToList
        ' Consecutive runs become "first-last", so 1,2,3 gives "1-3", and "8,7" comes out in
        ' ascending order.
        Assert.Equal(ranges, New Commands().EnumerationToRanges(list))
    End Sub

    <Theory>
    <InlineData("0123", True)>
    <InlineData("12a", False)>
    <InlineData("", False)>
    <InlineData(Nothing, False)>
    Public Sub OnlyDigitsTakesAsciiDigitsAlone(text As String, digits As Boolean)
        ' A leading zero still counts as a digit. Empty and Nothing give False.
        Assert.Equal(digits, Commands.OnlyDigits(text))
    End Sub

End Class

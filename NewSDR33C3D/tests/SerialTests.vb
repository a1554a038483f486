Imports Xunit

''' <summary>
''' Checks SDRIMPORTCOM and SDREXPORTCOM over /dev/ttyUSB0, whose other end is a process started
''' through Instrument or Cable. The import tests choose a folder under Personal with
''' AnswerFolderDialog and read the files saved there. The export test reads the file the instrument
''' received. Each test waits for its process or kills it before it ends.
''' </summary>
Public Class SerialTests

    <Fact>
    Public Sub SdrImportComSavesAFileForEachJobAndImportsThem()
        ' A new name for each run keeps older files out of the count.
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "sdr-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Open()
            ' BRIDGE's header is skipped, so one header is followed by two job blocks.
            Dim instrument = TestDrawing.Instrument("send", WriteFile(Job("ROAD").Concat(Job("BRIDGE").Skip(1)).ToArray))
            AnswerFolderDialog(Path.GetFileName(folder))
            Dim output = TypeLines("IMPORTALLTYPESOFPOINTS", "Survey", "SDRIMPORTCOM", "/dev/ttyUSB0", "YES")
            instrument.WaitForExit()
            Dim files = Directory.GetFiles(folder).OrderBy(Function(f) f).ToArray
            Assert.Equal({"BRIDGE_", "ROAD_"}, files.Select(Function(f) Path.GetFileName(f).Substring(0, Path.GetFileName(f).IndexOf("_") + 1)))
            ' Each saved file still starts with the header.
            Assert.All(files, Sub(f) Assert.Equal(Header, File.ReadLines(f).First))
            Assert.Contains("Точек импортировано: 10.", output)
            ' ROAD gets points 1 to 5 and BRIDGE gets 6 to 10, five points each under Survey.
            Assert.Equal("1,2", Groups()("ROAD - Станции"))
            Assert.Equal("3,4,5", Groups()("ROAD"))
            Assert.Equal("6,7", Groups()("BRIDGE - Станции"))
            Assert.Equal("8,9,10", Groups()("BRIDGE"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SdrExportComSendsTheGroupFramedBySTXAndETX()
        Open()
        TypeLines("IMPORTALLTYPESOFPOINTS", "Survey", "SDRIMPORT", WriteFile(Job("ROAD")))
        Dim received = IO.Path.GetTempFileName()
        Dim instrument = TestDrawing.Instrument("receive", received)
        AnswerDialog("Точки группы:", "ROAD")
        ' The Survey import left points 3, 4 and 5 in group ROAD.
        Assert.Contains("Точек передано: 3. Точек пропущено: 0.", TypeLines("SDREXPORTCOM", "/dev/ttyUSB0"))
        instrument.WaitForExit()
        Dim lines = File.ReadAllLines(received)
        Assert.Equal(Chr(2), lines(0))
        Assert.StartsWith("00NMSDR33 V04-04.02     ", lines(1))
        Assert.Equal({"10XDFrom Civil 3D   121111", "06NM1.00000000"}, lines.Skip(2).Take(2))
        ' Each name is right-aligned in 16 characters, followed by northing, easting and
        ' elevation. Point 2 has no elevation, so only blanks follow its easting.
        Assert.Equal({"08XD               11001.000        2001.000        99.500",
                      "08XD               21002.000        2002.000",
                      "08XD           KR_P31003.000        2003.000        98.000",
                      Chr(3)}, lines.Skip(4).Select(Function(l) l.TrimEnd()))
    End Sub

    <Fact>
    Public Sub SdrImportComStopsWhenTheLineFallsSilentAndKeepsWhatArrived()
        Dim folder = Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "sdr-test-timeout"))
        ' A cable that carries one job without the closing ETX line, then stays silent.
        Dim silentCable = Cable("socat", "PTY,link=/dev/ttyUSB0,raw,echo=0,wait-slave,pty-interval=0.1 SYSTEM:""cat " & WriteFile(Job("ROAD")) & "; sleep 20""")
        Try
            Open()
            AnswerFolderDialog(folder.Name)
            ' The job arrives without ETX, and the line then stays silent for 20 seconds.
            Assert.Contains("COM-порт не ответил вовремя.", TypeLines("SDRIMPORTCOM", "/dev/ttyUSB0"))
            ' What arrived before the timeout stays in the one saved file.
            Assert.EndsWith(Job("ROAD").Last & vbCr, File.ReadAllText(folder.GetFiles.Single.FullName))
        Finally
            ' The sleep would keep the cable running, so it is killed.
            Process.Start("kill", silentCable.Id.ToString).WaitForExit()
            silentCable.WaitForExit()
            folder.Delete(True)
        End Try
    End Sub

End Class

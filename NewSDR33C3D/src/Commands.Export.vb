' Writes a list of Civil 3D COGO point numbers out as SDR33 text records, either to a file picked
' in a save dialog or to a serial port the user picks at the command line. Both routines make two
' passes over the points. The first pass opens each point to choose its label and splits the
' points into whole-number names and text descriptions, then sorts each set and merges them into
' one number-to-label map. The second pass opens each point again and formats its northing,
' easting and elevation into fixed 16-character fields. Both read the shared ed, db and civilDoc
' fields, which the calling command must set first, and a point whose field would overflow is
' counted as skipped and is not written.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports System.Globalization
Imports System.IO

Partial Public Class Commands

    ''' <summary>
    ''' Each number in ptNumbers must be a COGO point of civilDoc and must appear only once, because
    ''' a repeated number makes the later Dictionary.Add throw. The save dialog opens only after the
    ''' labels are built, so a cancelled save still reads every point once.
    ''' </summary>
    Friend Shared Sub SavePointsToFile(ptNumbers As List(Of UInteger))
        ed.WriteMessage(vbCrLf & "Всего точек для экспорта: " & ptNumbers.Count.ToString)

        ' Holds points whose label is a whole number. Its values are UInteger, so they sort
        ' numerically: 9 comes before 10.
        Dim nameDic As New Dictionary(Of UInteger, UInteger) 'словарь номер - имя
        ' Holds points with any other description. These are sorted as text and written after all
        ' the numeric names.
        Dim codeDic As New Dictionary(Of UInteger, String) 'словарь номер - код

        For Each num In ptNumbers
            Using tran As Transaction = db.TransactionManager.StartTransaction
                ' Looking each point up by its number lets the same code serve a drawing selection
                ' and a point group alike.
                Dim cgPtId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(num)
                Dim cgPt As CogoPoint = cgPtId.GetObject(OpenMode.ForRead)
                ' In Visual Basic a string equals Nothing when it is either null or empty. A point
                ' with no description is therefore named by its own point number; point 57, for
                ' example, is written as 57.
                If cgPt.RawDescription = Nothing Then
                    nameDic.Add(cgPt.PointNumber, cgPt.PointNumber) 'если не имен и описания, то имя = номер
                Else
                    ' OnlyDigits rejects signs, spaces and decimal points, and TryParse then
                    ' checks that the value fits a UInteger. A description that the import built
                    ' as CODE_NAME, such as TREE_101, therefore lands in codeDic.
                    If OnlyDigits(cgPt.RawDescription) AndAlso UInteger.TryParse(cgPt.RawDescription, Nothing) Then
                        ' The digit string is converted to UInteger. "0042" is therefore written
                        ' as name 42; a value above 4294967295 is written as a description.
                        nameDic.Add(cgPt.PointNumber, cgPt.RawDescription) 'добавляем элемент в словарь номер - имя
                    Else
                        codeDic.Add(cgPt.PointNumber, cgPt.RawDescription) 'добавляем элемент в словарь номер - описание
                    End If
                End If
                ' Each point gets its own short read transaction, which ends here.
                tran.Commit()
            End Using
        Next

        ' Numeric names ascend by value and descriptions ascend by string comparison. Both stay
        ' keyed by point number so each point can be reopened later.
        Dim sortedList = (From item In nameDic Order By item.Value).ToList
        Dim sortedCodeList = (From item In codeDic Order By item.Value).ToList

        ' Filled with the names first, then the descriptions. The write loop walks its keys, and
        ' each value becomes the text written into the name field.
        Dim resultDic As New Dictionary(Of UInteger, String)
        For Each item In sortedList
            resultDic.Add(item.Key, item.Value.ToString)
        Next
        For Each item In sortedCodeList
            resultDic.Add(item.Key, item.Value)
        Next

        ' The last path used is offered again, and after OK the new path is stored back in the
        ' user settings.
        Dim fileName As String = My.Settings.ExportFromCivil3DPath
        Dim saveDialog = New SaveFileDialog("Сохранить", fileName, "sdr", "", SaveFileDialog.SaveFileDialogFlags.Default)
        Dim resDialog As System.Windows.Forms.DialogResult = saveDialog.ShowDialog
        Dim ptsSaved As UInteger = 0, ptsErrors As UInteger = 0
        Dim eih, nih, zih, pointName As String 'Считываемые строки
        If resDialog = System.Windows.Forms.DialogResult.OK Then 'Получаем имя и путь к импортируемому файлу
            fileName = saveDialog.Filename
            My.Settings.ExportFromCivil3DPath = fileName
            My.Settings.Save()
        Else
            ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
            Exit Sub
        End If

        ' The writer opens only after the dialog returns OK, so nothing is created when the user
        ' cancels. StreamWriter replaces any existing file of that name.
        Using sw = New StreamWriter(fileName)
            ' When the date takes 15 characters, the string 111111 sits in columns 40 to 45, so
            ' column 44 holds 1. The import reads that as easting at column 36 and northing at
            ' column 20, which is the order the point records below use.
            sw.WriteLine("00NM" & "SDR33 V04-04.02     " & Date.Now.ToString("dd-MMM-yy HH:mm", _
                      Initialization.dateFormat) & " " & "111111")

            ' The import takes the 12 characters after the record code, trimmed, as the job name.
            ' Here that is Civil3D.
            sw.WriteLine("10XD" & "Civil3D         121111")

            sw.WriteLine("06NM" & "1.00000000")
            ' Each point is opened again here because the first pass kept only its label. The
            ' order comes from how resultDic was filled.
            For Each num In resultDic.Keys
                Using tran As Transaction = db.TransactionManager.StartTransaction
                    Dim cgPtId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(num)
                    Dim cgPt As CogoPoint = cgPtId.GetObject(OpenMode.ForRead)

                    ' Coordinates are formatted with three decimals and a period in every culture.
                    ' A value longer than 16 characters, such as one with 13 digits before the
                    ' point, counts as an error and the point is not written.
                    eih = cgPt.Easting.ToString("F3", CultureInfo.InvariantCulture)
                    If Len(eih) > length Then
                        ptsErrors += 1
                        Continue For
                    Else
                        eih = eih.PadRight(length)
                    End If

                    nih = cgPt.Northing.ToString("F3", CultureInfo.InvariantCulture)
                    If Len(nih) > length Then
                        ptsErrors += 1
                        Continue For
                    Else
                        nih = nih.PadRight(length)
                    End If

                    ' A point without an elevation gets a field of 16 spaces. On import, CDbl
                    ' fails on that blank text and the point returns with a NaN elevation.
                    If Double.IsNaN(cgPt.Elevation) = True Then
                        zih = " "
                        zih = zih.PadRight(length)
                    Else
                        zih = cgPt.Elevation.ToString("F3", CultureInfo.InvariantCulture)
                        If Len(zih) > length Then
                            ptsErrors += 1
                            Continue For
                        Else
                            zih = zih.PadRight(length)
                        End If
                    End If

                    ' A label longer than 16 characters skips the whole point, even when its
                    ' coordinates fit.
                    If Len(resultDic(num)) > length Then
                        ptsErrors += 1
                        Continue For
                    Else
                        ' The label is right-aligned and upper-cased. The record is 08XD, then
                        ' name, northing, easting and elevation, each 16 wide, which makes 68
                        ' characters padded to 84.
                        pointName = resultDic(num).PadLeft(length).ToUpper
                    End If

                    'Создаём строку пункта
                    sw.WriteLine((filePt & pointName & nih & eih & zih).PadRight(84))
                    ptsSaved += 1

                    tran.Commit()
                End Using
            Next
        End Using

        ed.WriteMessage(vbCrLf & "Завершено. Точек экспортировано: " & ptsSaved.ToString & ". Точек пропущено: " _
                        & ptsErrors.ToString & ". ")
    End Sub

    ''' <summary>
    ''' Sends the same records as SavePointsToFile over a serial port, framed by an STX line before
    ''' and an ETX line after. It returns False with a message in errMsg when no port exists, when
    ''' the port prompt is cancelled, or when a write times out. Here the labels keep their case,
    ''' and each record gets 16 trailing spaces, which also makes 84 characters.
    ''' </summary>
    Friend Shared Function SendPointsToPort(ptNumbers As List(Of UInteger), ByRef errMsg As String) As Boolean
        ed.WriteMessage(vbCrLf & "Всего точек для экспорта: " & ptNumbers.Count.ToString)

        Dim nameDic As New Dictionary(Of UInteger, UInteger) 'словарь номер - имя
        Dim codeDic As New Dictionary(Of UInteger, String) 'словарь номер - код

        For Each num In ptNumbers
            Using tran As Transaction = db.TransactionManager.StartTransaction
                Dim cgPtId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(num)
                Dim cgPt As CogoPoint = cgPtId.GetObject(OpenMode.ForRead)
                If cgPt.RawDescription = Nothing Then
                    nameDic.Add(cgPt.PointNumber, cgPt.PointNumber) 'если не имен и описания, то имя = номер
                Else
                    If OnlyDigits(cgPt.RawDescription) AndAlso UInteger.TryParse(cgPt.RawDescription, Nothing) Then
                        nameDic.Add(cgPt.PointNumber, cgPt.RawDescription) 'добавляем элемент в словарь номер - имя
                    Else
                        codeDic.Add(cgPt.PointNumber, cgPt.RawDescription) 'добавляем элемент в словарь номер - описание
                    End If
                End If
                tran.Commit()
            End Using
        Next

        Dim sortedList = (From item In nameDic Order By item.Value).ToList
        Dim sortedCodeList = (From item In codeDic Order By item.Value).ToList

        Dim resultDic As New Dictionary(Of UInteger, String)
        For Each item In sortedList
            resultDic.Add(item.Key, item.Value.ToString)
        Next
        For Each item In sortedCodeList
            resultDic.Add(item.Key, item.Value)
        Next

        Dim ptsSaved As UInteger = 0, ptsErrors As UInteger = 0
        Dim eih, nih, zih, pointName As String 'Считываемые строки

        ' existPorts starts with one empty slot, so the count i, not the array length, tells
        ' whether any port was found. ReDim Preserve grows the array one name at a time.
        Dim existPorts(0) As String, i As Integer = 0
        For Each portName In System.IO.Ports.SerialPort.GetPortNames 'получаем List(Of String) всех портов
            ReDim Preserve existPorts(i)
            existPorts(i) = portName
            i = i + 1
        Next
        ' Sorted so the ports appear as keywords in name order.
        Array.Sort(Of String)(existPorts)

        If i > 0 Then 'Если есть COM-порты, то показываем форму с их списком
            Dim pko As New PromptKeywordOptions("")
            pko.Message = vbCrLf & "Выберите COM-порт к которому подключен тахеометр: "
            For Each port In existPorts
                pko.Keywords.Add(port)
            Next
            pko.AllowNone = False
            Dim pkr As PromptResult = ed.GetKeywords(pko)

            If pkr.Status = PromptStatus.OK Then
                ' The port runs at 9600 baud, 8 data bits, no parity and one stop bit, with
                ' XON/XOFF flow control. A write blocked for more than 2000 ms raises
                ' TimeoutException, which is handled below.
                Dim comPort As New System.IO.Ports.SerialPort
                With comPort
                    .PortName = pkr.StringResult
                    .BaudRate = 9600
                    .DataBits = 8
                    .Parity = Ports.Parity.None
                    .StopBits = Ports.StopBits.One
                    .Handshake = Ports.Handshake.XOnXOff
                    .WriteTimeout = 2000
                    ' WriteLine ends every line with CR LF, including the STX and ETX lines.
                    .NewLine = vbCrLf
                    .RtsEnable = False
                    .DtrEnable = False
                    .Encoding = Text.Encoding.ASCII
                End With

                Try
                    comPort.Open()
                    comPort.WriteLine(Chr(2)) 'пишим символ Ctrl-B (ASCII 2) в порт

                    comPort.WriteLine("00NM" & "SDR33 V04-04.02     " & Date.Now.ToString("dd-MMM-yy HH:mm", _
                                          Initialization.dateFormat) & " " & "111111")
                    comPort.WriteLine("10XD" & "From Civil 3D   121111")
                    comPort.WriteLine("06NM" & "1.00000000")
                    ' Unlike the file version, one read transaction covers all the points. A
                    ' skipped point simply moves on to the next number.
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        For Each num In resultDic.Keys
                            Dim cgPtId As ObjectId = civilDoc.CogoPoints.GetPointByPointNumber(num)
                            Dim cgPt As CogoPoint = cgPtId.GetObject(OpenMode.ForRead)

                            eih = cgPt.Easting.ToString("F3", CultureInfo.InvariantCulture)
                            If Len(eih) > length Then
                                ptsErrors += 1
                                Continue For
                            Else
                                eih = eih.PadRight(length)
                            End If

                            nih = cgPt.Northing.ToString("F3", CultureInfo.InvariantCulture)
                            If Len(nih) > length Then
                                ptsErrors += 1
                                Continue For
                            Else
                                nih = nih.PadRight(length)
                            End If

                            If Double.IsNaN(cgPt.Elevation) = True Then
                                zih = " "
                                zih = zih.PadRight(length)
                            Else
                                zih = cgPt.Elevation.ToString("F3", CultureInfo.InvariantCulture)
                                If Len(zih) > length Then
                                    ptsErrors += 1
                                    Continue For
                                Else
                                    zih = zih.PadRight(length)
                                End If
                            End If

                            If Len(resultDic(num)) > length Then
                                ptsErrors += 1
                                Continue For
                            Else
                                ' Right-aligned in 16 characters, so label 57 becomes 14 spaces
                                ' followed by 57.
                                pointName = resultDic(num).PadLeft(length)
                            End If

                            'Создаём строку пункта
                            comPort.WriteLine(filePt & pointName & nih & eih & zih & "                ")
                            ptsSaved += 1

                        Next
                        tran.Commit()
                    End Using
                    comPort.WriteLine(Chr(3)) 'пишим символ ETX (ASCII 3) в порт

                    If comPort.IsOpen Then
                        comPort.Close() 'закрываем порт
                    End If
                Catch ex As TimeoutException
                    ' The port is closed before False is returned, and the Finally block below
                    ' still runs afterwards.
                    If comPort.IsOpen Then
                        comPort.Close() 'закрываем порт
                    End If
                    errMsg = "*Прервано* COM-порт не ответил вовремя. "
                    Return False
                Finally
                    ' Any other error also releases the port before it reaches the caller.
                    comPort.Close()
                End Try

            Else
                ' The keyword prompt ended without OK, so nothing was sent.
                errMsg = "*Прервано* "
                Return False
            End If

            ' Reached only after the ETX line has been written.
            ed.WriteMessage(vbCrLf & "Завершено. Точек передано: " & ptsSaved.ToString & ". Точек пропущено: " _
                            & ptsErrors.ToString & ". ")
        Else
            errMsg = "*Прервано* В системе отсутствуют COM-порты. "
            Return False
        End If

        Return True
    End Function

End Class

' Defines the AutoCAD commands that move survey points between SDR33 text and Civil 3D COGO
' points, together with the record codes and column positions they share. An import reads a file,
' or files just received from a serial port, line by line. The 00NM header sets the coordinate
' columns, the first 10NM or 10XD record names the job, and each later 02TP, 08TP, 08XD or 08KI
' record adds one COGO point; imported points are then gathered into per-job point groups through
' GetPointGroup and EnumerationToRanges. The export commands collect point numbers from a group or
' a drawing selection and pass them to SavePointsToFile or SendPointsToPort. Every command first
' refreshes the shared doc, ed, db and civilDoc fields that the helpers read.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports System.IO.Ports
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class Commands

    ''' <summary>
    ''' Record codes are compared with the first four characters of each line.
    ''' </summary>
    Private Const header As String = "00NM"
    Private Const fileFormat As String = "SDR33"
    Private Const tsJob As String = "10NM"
    Private Const pcJob As String = "10XD"
    Private Const stationPt As String = "02TP"
    Private Const surveyPt As String = "08TP"
    Private Const userPt As String = "08KI"
    Private Const filePt As String = "08XD"
    ''' <summary>
    ''' Fields are 16 characters wide and start at these zero-based columns: name at 4, elevation at
    ''' 52, a survey point's code at 68 and a station's code at 84. The easting and northing columns
    ''' come from the header.
    ''' </summary>
    Private Const namePos As Byte = 4
    ''' <summary>
    ''' Set from column 44 of the header on each import and used for every later record of that
    ''' file.
    ''' </summary>
    Private xPos, yPos As Byte
    Private Const zPos As Byte = 52
    Private Const stCodePos As Byte = 84
    Private Const ptCodePos As Byte = 68
    Private Const length As Byte = 16

    ''' <summary>
    ''' Switches the ImportAllTypesOfPoints setting. It decides whether imports also create points
    ''' from 08XD and 08KI records, and how GetPointGroup names the survey group.
    ''' </summary>
    <CommandMethod("IMPORTALLTYPESOFPOINTS")> 'Функция импортирует все типы точек, а не только съёмочные
    Public Sub IMPORTALLTYPESOFPOINTS()
        doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        Using doc.LockDocument
            Dim pko As New PromptKeywordOptions("") With {.AllowNone = False}
            pko.Message = vbCrLf & "Импортировать все типы точек: "
            pko.Keywords.Add("All")
            pko.Keywords.Add("Survey")
            ' The current setting becomes the default keyword, so pressing Enter keeps it.
            Select Case My.Settings.ImportAllTypesOfPoints
                Case False
                    pko.Keywords.Default = "Survey"
                Case True
                    pko.Keywords.Default = "All"
            End Select
            Dim pkr As PromptResult = ed.GetKeywords(pko)

            Select Case pkr.Status
                Case PromptStatus.Cancel
                    ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
                Case PromptStatus.OK
                    Select Case pkr.StringResult
                        Case "All"
                            My.Settings.ImportAllTypesOfPoints = True
                        Case "Survey"
                            My.Settings.ImportAllTypesOfPoints = False
                    End Select
            End Select

            ' Saved even after a cancel; the setting is then written back unchanged.
            My.Settings.Save()
        End Using
    End Sub

    ''' <summary>
    ''' Imports one SDR33 file, picked in an open dialog, into the active drawing. Each point is
    ''' added and committed in its own transaction, so an error part way through keeps the points
    ''' created so far, though they are not put into groups.
    ''' </summary>
    <CommandMethod("SDRIMPORT")> 'Функция импорта файла SDR33
    Public Sub SDRIMPORT()
        'Получаем указатели
        doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' Each command refreshes these shared fields because the helpers in the other parts of the
        ' class read them rather than taking parameters.
        ed = doc.Editor
        db = doc.Database
        ' app is late-bound and is used only for ZoomExtents after the import.
        app = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
        civilDoc = CivilApplication.ActiveDocument

        'Инициируем переменные
        Dim fileName As String = Nothing 'имя файла SDR
        Dim rawPtCode As String = Nothing 'код съёмочной точки
        Dim isJobName As Boolean = False
        Dim fullJobName As String = Nothing
        Dim labelStyleId As ObjectId 'стиль подписи точек

        'Получаем имя и путь к импортируемому файлу
        Dim openDialog = New Autodesk.AutoCAD.Windows.OpenFileDialog("Открыть", fileName, "sdr", "", Autodesk.AutoCAD.Windows.OpenFileDialog.OpenFileDialogFlags.Default)
        Dim resDialog As DialogResult = openDialog.ShowDialog
        ' One list per record type. Each collects the numbers of the points created for that
        ' type's point group.
        Dim stationPtNumbers As New List(Of UInteger)
        Dim filePtNumbers As New List(Of UInteger)
        Dim userPtNumbers As New List(Of UInteger)
        Dim surveyPtNumbers As New List(Of UInteger)
        ' A cancelled dialog ends the command before the document is locked or the file is read.
        If resDialog = Windows.Forms.DialogResult.OK Then
            fileName = openDialog.Filename
        Else
            ed.WriteMessage(vbCrLf & "Прервано. ")
            Exit Sub
        End If

        Try
            Using doc.LockDocument 'Блокируем документ
                Dim eih, n, e, z As Double
                Using sr = New StreamReader(fileName)
                    ' l counts lines read, so only the first line is treated as the header.
                    Dim line, ptName As String, l As Integer = 0
                    Dim xPosDbl, yPosDbl, zPosDbl As Double
                    While Not sr.EndOfStream
                        l += 1
                        line = sr.ReadLine
                        ' The first line must start with 00NM followed by SDR33. A 1 in column 44
                        ' puts X, the easting, at column 36 and Y at column 20; any other value
                        ' swaps them. A file written by SavePointsToFile has 1 there.
                        If l = 1 Then 'Определяем позицию значения X и Y
                            If line.Substring(0, 4) = header Then
                                If line.Substring(4, 5) <> fileFormat Then
                                    ed.WriteMessage(vbCrLf & "Прервано. Строка #{0}: формат файла не SDR33. ", l)
                                    Exit Sub
                                End If
                                If line.Substring(44, 1) = "1" Then
                                    xPos = 36
                                    yPos = 20
                                Else
                                    xPos = 20
                                    yPos = 36
                                End If
                                ' Moves straight to the next line so the header is never parsed as
                                ' a point record.
                                Continue While 'К началу цикла, следующая строка - первая строка с точкой/системой измерений
                            Else
                                ed.WriteMessage(vbCrLf & "Прервано. Строка #{0}: не удалось прочитать заголовок. ", l)
                                Exit Sub
                            End If 'Конец проверки
                        End If 'Конец селекции по номеру строки
                        ' Lines shorter than four characters, such as blank ones, carry no record
                        ' code and are skipped.
                        If line.Length < 4 Then
                            Continue While
                        End If
                        ' Records before the first 10NM or 10XD job record are ignored. The job
                        ' name is the 12 characters after the code, trimmed. After that, any later
                        ' job line falls outside the record cases below, so all points go under
                        ' the first job name.
                        If isJobName = False Then
                            If line.Substring(0, 4) = tsJob OrElse line.Substring(0, 4) = pcJob Then
                                fullJobName = Trim(line.Substring(namePos, 12))
                                isJobName = True
                            End If
                        Else
                            Select Case line.Substring(0, 4)
                                ' A station yields a point only if both coordinates parse. CDbl
                                ' throws InvalidCastException on a blank field, which sets eih to
                                ' 0; here eih is only a flag, and -1 means success.
                                Case stationPt 'Чтение свойств станций 02TP
                                    ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim(имя станции)
                                    Try
                                        ' With the header's column 44 set to 1, a record with
                                        ' 512.000 in columns 36 to 51 and 1020.000 in columns 20
                                        ' to 35 gives X 512 and Y 1020.
                                        xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем станции X
                                        yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем станции Y
                                        eih = -1
                                    Catch ex As InvalidCastException
                                        eih = 0
                                    End Try
                                    Try
                                        ' A blank elevation does not skip the point; z set to 0
                                        ' makes its elevation NaN below.
                                        zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем станции Z
                                        z = -1
                                    Catch ex As InvalidCastException
                                        z = 0
                                    End Try
                                    ' The station code sits in columns 84 to 99, so this read
                                    ' needs a line of at least 100 characters. A shorter line
                                    ' throws, and the outer Catch ends the import with the points
                                    ' already committed still in place.
                                    Dim rawDesc As String = Trim(line.Substring(stCodePos, length))

                                    If eih = -1 Then
                                        Using trans1 As Transaction = db.TransactionManager.StartTransaction
                                            Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                            Dim objId As ObjectId
                                            ' The point is placed at zero height and numbered by
                                            ' the drawing's next point number setting, which the
                                            ' True argument selects. Its elevation is set
                                            ' separately afterwards.
                                            objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                            Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                            If z = -1 Then
                                                cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                            Else
                                                cgPt.Elevation = Double.NaN
                                            End If

                                            If rawDesc.Length = 0 Then
                                                ' The description links back to export. A station
                                                ' named 12 with no code gets 12 and exports under
                                                ' that number, while code CP with name 12 gives
                                                ' CP_12, which exports as a text label.
                                                cgPt.RawDescription = ptName.ToUpper 'имя станции остаётся RawName
                                            Else
                                                cgPt.RawDescription = (rawDesc & "_" & ptName).ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                            End If
                                            cgPt.LabelStyleId = labelStyleId
                                            stationPtNumbers.Add(cgPt.PointNumber)
                                            ' Committing each point on its own keeps it even if a
                                            ' later line fails.
                                            trans1.Commit()
                                        End Using 'завершаем транзакцию
                                    End If
                                Case filePt
                                    ' 08XD records, the type the export writes, are imported only
                                    ' when ImportAllTypesOfPoints is on. n is their success flag.
                                    If My.Settings.ImportAllTypesOfPoints = True Then
                                        ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim имя файла на ПК
                                        Try
                                            xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем станции X
                                            yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем станции Y
                                            n = -1
                                        Catch ex As InvalidCastException
                                            n = 0
                                        End Try
                                        Try
                                            zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем станции Z
                                            z = -1
                                        Catch ex As InvalidCastException
                                            z = 0
                                        End Try
                                        If n = -1 Then
                                            Using trans4 As Transaction = db.TransactionManager.StartTransaction
                                                Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                Dim objId As ObjectId 'создаём ObjectId 
                                                objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                If z = -1 Then
                                                    cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                Else
                                                    cgPt.Elevation = Double.NaN
                                                End If

                                                ' The description is just the upper-cased name with
                                                ' no code prefix. A point exported under name 57
                                                ' therefore returns with description 57, and
                                                ' TREE_101 returns as TREE_101.
                                                cgPt.RawDescription = ptName.ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                cgPt.LabelStyleId = labelStyleId
                                                filePtNumbers.Add(cgPt.PointNumber)
                                                trans4.Commit()
                                            End Using 'завершаем транзакцию
                                        End If
                                    End If
                                Case userPt
                                    ' 08KI records follow the same rules as 08XD but go to the
                                    ' user list. Their reads end at column 67, so these lines need
                                    ' at least 68 characters; e is their success flag.
                                    If My.Settings.ImportAllTypesOfPoints = True Then
                                        ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim имя файла на ПК
                                        Try
                                            xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем станции X
                                            yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем станции Y
                                            e = -1
                                        Catch ex As InvalidCastException
                                            e = 0
                                        End Try
                                        Try
                                            zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем станции Z
                                            z = -1
                                        Catch ex As InvalidCastException
                                            z = 0
                                        End Try
                                        If e = -1 Then
                                            Using trans4 As Transaction = db.TransactionManager.StartTransaction
                                                Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                Dim objId As ObjectId 'создаём ObjectId 
                                                objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                If z = -1 Then
                                                    cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                Else
                                                    cgPt.Elevation = Double.NaN
                                                End If

                                                cgPt.RawDescription = ptName.ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                cgPt.LabelStyleId = labelStyleId
                                                userPtNumbers.Add(cgPt.PointNumber)
                                                trans4.Commit()
                                            End Using 'завершаем транзакцию
                                        End If
                                    End If
                                ' Survey points are always imported, like stations. Their code is
                                ' read from columns 68 to 83, so a survey line needs at least 84
                                ' characters.
                                Case surveyPt 'Чтение базавых точек
                                    ptName = Trim(line.Substring(namePos, length)) 'запоминаем имя точки
                                    Try
                                        xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем базовой точки X
                                        yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем базовой точки Y
                                        eih = -1
                                    Catch ex As InvalidCastException
                                        eih = 0
                                    End Try
                                    Try
                                        zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем базовой точки Z
                                        z = -1
                                    Catch ex As InvalidCastException
                                        z = 0
                                    End Try
                                    rawPtCode = Trim(line.Substring(ptCodePos, length)) 'запоминаем имя кода базовой точки

                                    'Create a the point 
                                    If eih = -1 Then
                                        Using trans3 As Transaction = db.TransactionManager.StartTransaction
                                            Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                            Dim objId As ObjectId
                                            objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                            Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                            If z = -1 Then
                                                cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                            Else
                                                cgPt.Elevation = Double.NaN
                                            End If

                                            ' A survey point with code TREE and name 101 gets
                                            ' TREE_101. Without a code it gets 101, which the
                                            ' export later treats as a numeric name.
                                            If rawPtCode.Length = 0 Then
                                                cgPt.RawDescription = ptName.ToUpper 'имя точки остаётся RawName
                                            Else
                                                cgPt.RawDescription = (rawPtCode & "_" & ptName).ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                            End If
                                            cgPt.LabelStyleId = labelStyleId
                                            surveyPtNumbers.Add(cgPt.PointNumber)
                                            trans3.Commit()
                                        End Using 'завершаем транзакцию
                                    End If
                            End Select
                        End If
                    End While

                    ' A file with no job record ends here. Its points have already been created
                    ' and committed, but none of them is put in a group.
                    If isJobName = False Then
                        ed.WriteMessage(vbCrLf & "Не удалось прочитать имя проекта. ")
                        Exit Sub
                    End If
                End Using 'завершаем чтение SDR файла

                ' Counted before the groups' earlier numbers are added to the lists.
                Dim ptsImported As Integer = stationPtNumbers.Count + filePtNumbers.Count + userPtNumbers.Count + surveyPtNumbers.Count
                'Выбираем группы точек
                If stationPtNumbers.Count > 0 Then
                    ' For each type that produced points, the group is found or created, its
                    ' existing members are added to the new numbers, and the combined list becomes
                    ' the IncludeNumbers range text. New 7,8,9 plus existing 1,2,3 give 1-3,7-9.
                    Dim ptsGrIdStationPt As ObjectId = GetPointGroup(fullJobName, PointType.Station)
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim stPtsGroup As PointGroup = ptsGrIdStationPt.GetObject(OpenMode.ForRead)
                        stationPtNumbers.AddRange(stPtsGroup.GetPointNumbers.ToList)
                        Dim stPtsGroupStr As String = EnumerationToRanges(stationPtNumbers)
                        Dim valStationQuery As New StandardPointGroupQuery With {.IncludeNumbers = stPtsGroupStr}
                        With stPtsGroup
                            ' The group is opened for read and upgraded only here. SetQuery
                            ' replaces the previous query, and Update refreshes the group's
                            ' membership from it.
                            .UpgradeOpen()
                            .SetQuery(valStationQuery)
                            .Update()
                        End With
                        tran.Commit()
                    End Using
                End If
                If filePtNumbers.Count > 0 Then
                    Dim ptsGrIdFilePt As ObjectId = GetPointGroup(fullJobName, PointType.FromFile)
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim filePtsGroup As PointGroup = ptsGrIdFilePt.GetObject(OpenMode.ForRead)
                        filePtNumbers.AddRange(filePtsGroup.GetPointNumbers.ToList)
                        Dim filePtsGroupStr As String = EnumerationToRanges(filePtNumbers)
                        Dim valFileQuery As New StandardPointGroupQuery With {.IncludeNumbers = filePtsGroupStr}
                        With filePtsGroup
                            .UpgradeOpen()
                            .SetQuery(valFileQuery)
                            .Update()
                        End With
                        tran.Commit()
                    End Using
                End If
                If userPtNumbers.Count > 0 Then
                    Dim ptsGrIdUserPt As ObjectId = GetPointGroup(fullJobName, PointType.UserInput)
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim userPtsGroup As PointGroup = ptsGrIdUserPt.GetObject(OpenMode.ForRead)
                        userPtNumbers.AddRange(userPtsGroup.GetPointNumbers.ToList)
                        Dim userPtsGroupStr As String = EnumerationToRanges(userPtNumbers)
                        Dim valUserQuery As New StandardPointGroupQuery With {.IncludeNumbers = userPtsGroupStr}
                        With userPtsGroup
                            .UpgradeOpen()
                            .SetQuery(valUserQuery)
                            .Update()
                        End With
                        tran.Commit()
                    End Using
                End If
                If surveyPtNumbers.Count > 0 Then
                    ' With the setting off, GetPointGroup names this group exactly like the job,
                    ' so a job's survey points share that group.
                    Dim ptsGrIdSurveyPt As ObjectId = GetPointGroup(fullJobName, PointType.SurveyPoint)
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim svPtsGroup As PointGroup = ptsGrIdSurveyPt.GetObject(OpenMode.ForRead)
                        surveyPtNumbers.AddRange(svPtsGroup.GetPointNumbers.ToList)
                        Dim svPtsGroupStr As String = EnumerationToRanges(surveyPtNumbers)
                        Dim valSurveyPtsQuery As New StandardPointGroupQuery With {.IncludeNumbers = svPtsGroupStr}
                        With svPtsGroup
                            .UpgradeOpen()
                            .SetQuery(valSurveyPtsQuery)
                            .Update()
                        End With
                        tran.Commit()
                    End Using
                End If

                ' A late-bound call on the AutoCAD application object that zooms to the drawing
                ' extents.
                app.ZoomExtents()
                ed.WriteMessage(vbCrLf & "Завершено. Точек импортировано: " & ptsImported.ToString & ". ")
            End Using
        Catch ex As System.Exception
            ' Any other exception, such as Substring running past the end of a short line, ends
            ' the command with its text printed. Points already committed stay in the drawing.
            ed.WriteMessage(vbCrLf & "Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Exports points to an SDR33 file, taken either from one point group or from a selection made
    ''' in the drawing, as chosen in GetPointsDialog.
    ''' </summary>
    <CommandMethod("SDREXPORT")> 'Функционал экспорта в SDR33
    Public Sub SDREXPORT()
        'Получаем указатели
        doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database
        civilDoc = CivilApplication.ActiveDocument
        ' These shared fields carry the dialog's choice back to this method. They are reset so a
        ' previous run's choice does not carry over.
        exitThere = False
        getCustom = False
        ptGroupNames = Nothing 'необходимо сбрасывать значения в нуль
        ptGroupName = Nothing 'перед запуском процедуры
        Dim msgText As String = Nothing
        Dim selectedPoints As List(Of UInteger) = Nothing 'выбранные точки
        Try
            Using doc.LockDocument
                If civilDoc.CogoPoints.Count = 0 Then
                    ed.WriteMessage(vbCrLf & "В чертеже отсутствуют точки COGO? ")
                    Exit Sub
                End If
                If PointGroupsToArray(ptGroupNames, msgText) = False Then
                    ed.WriteMessage(vbCrLf & msgText) 'выводим сообщение об ошибке
                    Exit Sub
                End If

                Using tran As Transaction = db.TransactionManager.StartTransaction
                    ' The name of the drawing's all-points group is stored in the shared
                    ' allPtsGrName before the dialog is shown.
                    Dim allPtsGroup As PointGroup = civilDoc.PointGroups.AllPointsPointGroupId.GetObject(OpenMode.ForRead)
                    allPtsGrName = allPtsGroup.Name
                    tran.Commit()
                End Using

                ' Shows the dialog modally. After it closes, exitThere, getCustom and ptGroupName
                ' decide the path below.
                GetPoints()
                If exitThere = True Then
                    ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
                    Exit Sub
                End If

                ' When getCustom is set, the user selects COGO points in the drawing. An empty or
                ' cancelled selection stops the command here.
                If getCustom = True Then
                    selectedPoints = PickPoints()
                    If selectedPoints.Count = 0 Then
                        ed.WriteMessage(vbCrLf & "*Прервано* Не выбраны точки для экспорта. ")
                        Exit Sub
                    End If
                End If

                ' A chosen group is matched by name, and its point numbers replace any selection
                ' made above. An empty group stops the command.
                If ptGroupName IsNot Nothing Then
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim ptId As ObjectId, ptGr As PointGroup
                        'Находим выбранную группу для получения её номеров
                        For Each ptId In civilDoc.PointGroups
                            ptGr = tran.GetObject(ptId, OpenMode.ForRead)
                            If ptGroupName = ptGr.Name Then
                                If ptGr.PointsCount < 1 Then
                                    ed.WriteMessage(vbCrLf & "*Прервано* В указанной группе точек отсутвуют точки. ")
                                    Exit Sub
                                End If
                                selectedPoints = ptGr.GetPointNumbers.ToList 'заполняем список точек
                            End If
                        Next
                        tran.Commit()
                    End Using
                End If

                ' selectedPoints holds the numbers from the selection or from the group.
                SavePointsToFile(selectedPoints)
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "*Прервано* Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Receives SDR33 data from an instrument on a serial port and saves each job as its own .sdr
    ''' file in a chosen folder. It can then import every saved file under the same rules as
    ''' SDRIMPORT, each file into the groups of its own job.
    ''' </summary>
    <CommandMethod("SDRIMPORTCOM")> 'Функция импорта файла SDR33
    Public Sub SDRIMPORTCOM()
        'Получаем указатели
        doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database
        app = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication
        civilDoc = CivilApplication.ActiveDocument

        'Получаем список доступных COM - портов
        Dim ports As String() = New String(0) {}
        Dim portCount As Integer = 0
        Dim pathArray = New String(0) {}
        Dim numFiles As Integer = 0
        ' These lists are reused for every imported file and cleared at the start of each one.
        Dim stationPtNumbers, filePtNumbers, userPtNumbers, surveyPtNumbers As New List(Of UInteger)
        ' Accumulates the points created over all files.
        Dim ptsImported As Integer = 0
        Dim labelStyleId As ObjectId 'стиль подписи точек
        For Each port In SerialPort.GetPortNames 'получаем List(Of String) всех портов
            ReDim Preserve ports(portCount)
            ports(portCount) = port
            portCount = portCount + 1
        Next
        Array.Sort(Of String)(ports)
        Try
            Using doc.LockDocument 'Блокируем документ
                'Если есть COM-порты, то показываем форму с их списком
                If portCount > 0 Then
                    ' PortSelection returns NA for any prompt result other than OK.
                    Dim selPort As String = PortSelection(ports)
                    If selPort = "NA" Then
                        ed.WriteMessage(vbCrLf & "*Прервано* ")
                        Exit Sub
                    Else
                        Dim comPort As New SerialPort
                        With comPort
                            .PortName = selPort
                            .BaudRate = 9600
                            .DataBits = 8
                            .Parity = Parity.None
                            .StopBits = StopBits.One
                            .Handshake = Handshake.XOnXOff
                            ' ReadLine waits up to 10000 ms for each line, and a longer silence
                            ' raises TimeoutException, which ends the transfer. NewLine keeps the
                            ' SerialPort default, a line feed.
                            .ReadTimeout = 10000
                            .RtsEnable = False
                            .DtrEnable = False
                            .Encoding = Encoding.ASCII
                        End With

                        'Запрашиваем папку для сохранения SDR-файлов. Если нажали "Отмена", то прерыываем программу.
                        Dim fileDir As String = Nothing
                        Dim folderDialog As New FolderBrowserDialog With {.ShowNewFolderButton = True, .Description = "Укажите папку для сохранения файлов."}
                        Dim resFolder = folderDialog.ShowDialog
                        If resFolder = Windows.Forms.DialogResult.Cancel Then
                            ed.WriteMessage(vbCrLf & "*Прервано* ")
                            Exit Sub
                        Else
                            fileDir = folderDialog.SelectedPath
                        End If

                        'Создаём строковые переменные
                        Dim tmpStr As String = ""
                        Dim headerStr As String = Nothing
                        Dim tmpTsName As String = Nothing
                        Dim newFileName As String = Nothing
                        Dim sw As StreamWriter = Nothing

                        'Запускаем приём данных из COM-порта
                        Try
                            comPort.Open()
                            ' tmpStr starts empty, so the loop runs at least once. It ends after
                            ' the line that begins with ETX, which is handled at the bottom of the
                            ' loop.
                            While tmpStr.StartsWith(Chr(3)) = False 'Читаем строки пока не встретим символ ETX (ASCII-3)
                                tmpStr = comPort.ReadLine() 'читаем строку и пишем её в переменную
                                ' A header is not written at once. It is kept and written at the
                                ' top of every job file opened after it, so each saved file starts
                                ' with the header whose column 44 sets the coordinate columns on
                                ' import. A later header replaces it for the jobs that follow.
                                If tmpStr.StartsWith(header) = True Then
                                    ' A header that is not SDR33 stops the command. The Finally
                                    ' block still closes the port and any open file.
                                    If tmpStr.Substring(4, 5) <> fileFormat Then 'проверяем, на наличие подстроки "SDR33" в
                                        ed.WriteMessage(vbCrLf & "*Прервано* Формат файла не SDR33. ")
                                        Exit Sub 'строке #4, если подстрока отсутствует, то прерываем программу
                                    End If
                                    headerStr = tmpStr 'пишем строку заголовка в переменную
                                End If

                                ' Each 10NM job record closes the previous file and starts a new
                                ' one named after the job, with an underscore, a time stamp to the
                                ' minute and .sdr added, in fileDir. Only 10NM starts a file.
                                If tmpStr.StartsWith(tsJob) = True Then
                                    ' newFileName stays Nothing until the first job arrives, so
                                    ' this test tells whether a writer is open.
                                    If newFileName <> Nothing Then 'Проверяем файл открыт?
                                        sw.Close() 'закрываем файл
                                    End If
                                    tmpTsName = Trim(tmpStr.Substring(namePos, 12)) 'извлекаем имя контроллера из строки
                                    ' Characters that a file name may not contain, such as a
                                    ' slash, become underscores.
                                    For Each invalidChar As Char In Path.GetInvalidFileNameChars 'заменяем недопустимые в имени файла символы
                                        tmpTsName = tmpTsName.Replace(invalidChar, "_"c)
                                    Next
                                    newFileName = fileDir & "\" & tmpTsName & "_" & Date.Now.ToString("yyyyMMddHHmm") & ".sdr" 'формируем имя файла
                                    ' A second job of the same name in the same minute gets its file number
                                    ' added, so it does not overwrite the first.
                                    If Array.IndexOf(pathArray, newFileName) >= 0 Then newFileName = newFileName.Insert(newFileName.Length - 4, "_" & numFiles.ToString)
                                    ' The empty file created here is then opened by the
                                    ' StreamWriter.
                                    File.Create(newFileName).Dispose() 'Создаём и закрываем файл
                                    sw = New StreamWriter(newFileName) 'открываем StreamWriter
                                    ' Write is used rather than WriteLine. With a line-feed
                                    ' NewLine, ReadLine drops only the LF, so a CR sent by the
                                    ' instrument stays at the end of the text and ends the line in
                                    ' the file; StreamReader.ReadLine later accepts that CR as a
                                    ' line break.
                                    sw.Write(headerStr & vbCrLf & tmpStr) 'пишим в файл строки заголовка и проекта
                                    ' pathArray begins with one empty slot, which the first file
                                    ' name fills. Each later name grows it by one.
                                    ReDim Preserve pathArray(numFiles)
                                    pathArray(numFiles) = newFileName
                                    numFiles = numFiles + 1 'увеличиваем счётчик файлов
                                End If

                                'проверяем, если строка не начинается с символа ETX (3), не начинается с символа Ctrl-C (2),
                                'не начинается с символов данных файла(00NM), то пишем её в файл
                                If Not tmpStr.StartsWith(Chr(2)) And Not tmpStr.StartsWith(Chr(3)) And _
                                    Not tmpStr.StartsWith(header) And Not tmpStr.StartsWith(tsJob) Then
                                    ' Lines that arrive before the first job record are dropped
                                    ' because no file is open yet.
                                    If newFileName <> Nothing Then
                                        sw.Write(tmpStr) 'пишем строку в открытый файл
                                    End If
                                End If

                                ' The ETX line closes the last file, and the While test then sees
                                ' it and leaves the loop.
                                If tmpStr.StartsWith(Chr(3)) = True Then
                                    If newFileName <> Nothing Then
                                        sw.Close() 'закрываем файл
                                    End If
                                    'пришли к концу передаваемых данных. выходим из цикла.
                                End If
                            End While 'конец цикла

                            If comPort.IsOpen Then
                                comPort.Close() 'закрываем порт
                            End If
                        Catch ex As TimeoutException
                            If comPort.IsOpen Then
                                comPort.Close() 'закрываем порт
                            End If
                            ed.WriteMessage(vbCrLf & "*Прервано* COM-порт не ответил вовремя. ")
                            ' Nothing is imported after a timeout, not even files that were
                            ' already saved.
                            Exit Sub
                        Finally
                            ' However the transfer ends, the port is released and the open job
                            ' file keeps the lines it has received.
                            comPort.Close()
                            If sw IsNot Nothing Then sw.Close()
                        End Try

                        ' Import is offered only if at least one job file was saved.
                        If numFiles > 0 Then 'Если сохранено некоторое количество файлов, формируем точки в Civil

                            'Спрашиваем, импортировать ли точки? Если да, то запускаем процедуру импорта.
                            Dim pkoFileSave As New PromptKeywordOptions("")
                            With pkoFileSave
                                .Message = vbCrLf & "Завершено. Файлов сохранено: " & numFiles.ToString & ". Импортировать точки? "
                                .Keywords.Add("NO")
                                .Keywords.Add("YES")
                                ' NO is the default, so pressing Enter keeps the files without
                                ' importing them. A cancelled prompt matches neither keyword, and
                                ' the command ends without a message.
                                .Keywords.Default = "NO"
                                .AllowNone = False
                            End With
                            Dim pkrFileSave As PromptResult = ed.GetKeywords(pkoFileSave)
                            If pkrFileSave.StringResult = "NO" Then
                                ed.WriteMessage(vbCrLf & "Завершено. ")
                                Exit Sub
                            ElseIf pkrFileSave.StringResult = "YES" Then
                                ' Each saved file is parsed like SDRIMPORT, including the header
                                ' on its first line that sets the coordinate columns.
                                For Each sdrFile In pathArray
                                    ' Each file's groups take only that file's points.
                                    stationPtNumbers.Clear() : filePtNumbers.Clear() : userPtNumbers.Clear() : surveyPtNumbers.Clear()

                                    'Инициируем переменные
                                    Dim isJobName As Boolean = False
                                    ' The job name and its flag are reset for each file, so each
                                    ' file's points are grouped under that file's own job.
                                    Dim fullJobName As String = Nothing
                                    'Получаем имя и путь к импортируемому файлу
                                    Dim eih, n, e, z As Double 'Переменные для определения является ли точка непустой
                                    Using sr = New StreamReader(sdrFile)
                                        Dim line, ptName As String, l As Integer = 0
                                        Dim xPosDbl, yPosDbl, zPosDbl As Double
                                        While Not sr.EndOfStream
                                            l += 1
                                            line = sr.ReadLine
                                            ' The first line of a saved file is the header copied
                                            ' from the port, so its column 44 decides the X and Y
                                            ' columns for this file alone.
                                            If l = 1 Then 'Определяем позицию значения X и Y
                                                If line.Substring(0, 4) = header Then
                                                    If line.Substring(4, 5) <> fileFormat Then
                                                        ed.WriteMessage(vbCrLf & "Прервано. Строка #{0}: формат файла не SDR33. ", l)
                                                        ' A bad header stops the whole command. Later files
                                                        ' stay unimported, and points from earlier files
                                                        ' stay in the drawing.
                                                        Exit Sub
                                                    End If
                                                    If line.Substring(44, 1) = "1" Then
                                                        xPos = 36
                                                        yPos = 20
                                                    Else
                                                        xPos = 20
                                                        yPos = 36
                                                    End If
                                                    Continue While 'К началу цикла, следующая строка - первая строка с точкой/системой измерений
                                                Else
                                                    ed.WriteMessage(vbCrLf & "Прервано. Строка #{0}: не удалось прочитать заголовок. ", l)
                                                    Exit Sub
                                                End If
                                            End If
                                            If line.Length < 4 Then
                                                Continue While 'если длина < 4 символов, то пропускаем строку
                                            End If
                                            If isJobName = False Then
                                                If line.Substring(0, 4) = tsJob OrElse line.Substring(0, 4) = pcJob Then
                                                    fullJobName = Trim(line.Substring(namePos, 12)) 'запоминаем имя работы
                                                    isJobName = True
                                                End If
                                            Else
                                                Select Case line.Substring(0, 4)
                                                    ' Both coordinates must parse or the station is
                                                    ' skipped, and a blank elevation becomes NaN.
                                                    Case stationPt 'Чтение свойств станций 02TP
                                                        ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim(имя станции)
                                                        Try
                                                            xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем станции X
                                                            yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем станции Y
                                                            eih = -1
                                                        Catch ex As InvalidCastException
                                                            eih = 0
                                                        End Try
                                                        Try
                                                            zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем станции Z
                                                            z = -1
                                                        Catch ex As InvalidCastException
                                                            z = 0
                                                        End Try
                                                        ' As in SDRIMPORT, this read needs a line of at
                                                        ' least 100 characters.
                                                        Dim rawDesc As String = Trim(line.Substring(stCodePos, length))

                                                        If eih = -1 Then
                                                            Using trans1 As Transaction = db.TransactionManager.StartTransaction
                                                                Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                                Dim objId As ObjectId
                                                                objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                                Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                                If z = -1 Then
                                                                    cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                                Else
                                                                    cgPt.Elevation = Double.NaN
                                                                End If

                                                                If rawDesc.Length = 0 Then
                                                                    cgPt.RawDescription = ptName.ToUpper 'имя станции остаётся RawName
                                                                Else
                                                                    cgPt.RawDescription = (rawDesc & "_" & ptName).ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                                End If
                                                                cgPt.LabelStyleId = labelStyleId
                                                                stationPtNumbers.Add(cgPt.PointNumber)
                                                                trans1.Commit()
                                                            End Using 'завершаем транзакцию
                                                        End If
                                                    Case filePt
                                                        ' 08XD and 08KI records are read only when
                                                        ' ImportAllTypesOfPoints is on, and they get the
                                                        ' upper-cased name alone as their description.
                                                        If My.Settings.ImportAllTypesOfPoints = True Then
                                                            ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim имя файла на ПК
                                                            Try
                                                                xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем точки X
                                                                yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем точки Y
                                                                n = -1
                                                            Catch ex As InvalidCastException
                                                                n = 0
                                                            End Try
                                                            Try
                                                                zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем точки Z
                                                                z = -1
                                                            Catch ex As InvalidCastException
                                                                z = 0
                                                            End Try
                                                            If n = -1 Then
                                                                Using trans4 As Transaction = db.TransactionManager.StartTransaction
                                                                    Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                                    Dim objId As ObjectId 'создаём ObjectId 
                                                                    objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                                    Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                                    If z = -1 Then
                                                                        cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                                    Else
                                                                        cgPt.Elevation = Double.NaN
                                                                    End If

                                                                    cgPt.RawDescription = ptName.ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                                    cgPt.LabelStyleId = labelStyleId
                                                                    filePtNumbers.Add(cgPt.PointNumber)
                                                                    trans4.Commit()
                                                                End Using 'завершаем транзакцию
                                                            End If
                                                        End If
                                                    Case userPt
                                                        If My.Settings.ImportAllTypesOfPoints = True Then
                                                            ptName = Trim(line.Substring(namePos, length)) 'запоминаем Trim имя файла на ПК
                                                            Try
                                                                xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем точки X
                                                                yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем точки Y
                                                                e = -1
                                                            Catch ex As InvalidCastException
                                                                e = 0
                                                            End Try
                                                            Try
                                                                zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем точки Z
                                                                z = -1
                                                            Catch ex As InvalidCastException
                                                                z = 0
                                                            End Try
                                                            If e = -1 Then
                                                                Using trans4 As Transaction = db.TransactionManager.StartTransaction
                                                                    Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                                    Dim objId As ObjectId 'создаём ObjectId 
                                                                    objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                                    Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                                    If z = -1 Then
                                                                        cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                                    Else
                                                                        cgPt.Elevation = Double.NaN
                                                                    End If

                                                                    cgPt.RawDescription = ptName.ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                                    cgPt.LabelStyleId = labelStyleId
                                                                    userPtNumbers.Add(cgPt.PointNumber)
                                                                    trans4.Commit()
                                                                End Using 'завершаем транзакцию
                                                            End If
                                                        End If
                                                    ' Survey records are always imported and keep their
                                                    ' code as a prefix: code FENCE with name 7 gives
                                                    ' FENCE_7.
                                                    Case surveyPt 'Чтение базовых точек 08TP
                                                        ptName = Trim(line.Substring(namePos, length)) 'запоминаем имя точки
                                                        Try
                                                            xPosDbl = CDbl(Trim(line.Substring(xPos, length))) 'запоминаем базовой точки X
                                                            yPosDbl = CDbl(Trim(line.Substring(yPos, length))) 'запоминаем базовой точки Y
                                                            eih = -1
                                                        Catch ex As InvalidCastException
                                                            eih = 0
                                                        End Try
                                                        Try
                                                            zPosDbl = CDbl(Trim(line.Substring(zPos, length))) 'запоминаем базовой точки Z
                                                            z = -1
                                                        Catch ex As InvalidCastException
                                                            z = 0
                                                        End Try
                                                        Dim rawPtCode As String = Trim(line.Substring(ptCodePos, length)) 'запоминаем имя кода базовой точки

                                                        'Create a the point 
                                                        If eih = -1 Then
                                                            Using trans3 As Transaction = db.TransactionManager.StartTransaction
                                                                Dim CgptColl As CogoPointCollection = civilDoc.CogoPoints
                                                                Dim objId As ObjectId
                                                                objId = CgptColl.Add(New Point3d(xPosDbl, yPosDbl, 0), True)
                                                                Dim cgPt As CogoPoint = objId.GetObject(OpenMode.ForWrite)
                                                                If z = -1 Then
                                                                    cgPt.Elevation = CDbl(Trim(line.Substring(zPos, length)))
                                                                Else
                                                                    cgPt.Elevation = Double.NaN
                                                                End If

                                                                If rawPtCode.Length = 0 Then
                                                                    cgPt.RawDescription = ptName.ToUpper 'имя точки остаётся RawName
                                                                Else
                                                                    cgPt.RawDescription = (rawPtCode & "_" & ptName).ToUpper 'RawDescription = имяКодаТочки_имяСтанции
                                                                End If
                                                                cgPt.LabelStyleId = labelStyleId
                                                                surveyPtNumbers.Add(cgPt.PointNumber)
                                                                trans3.Commit()
                                                            End Using 'завершаем транзакцию
                                                        End If
                                                End Select
                                            End If
                                        End While

                                        ' Stops the command if a file has no job record, and the
                                        ' files after it are not imported.
                                        If isJobName = False Then
                                            ed.WriteMessage(vbCrLf & "Не удалось прочитать имя проекта. ")
                                            Exit Sub
                                        End If
                                    End Using 'завершаем чтение SDR файла

                                    ' Counted before each group's earlier members are added, and
                                    ' summed over all files.
                                    ptsImported += stationPtNumbers.Count + filePtNumbers.Count + userPtNumbers.Count + surveyPtNumbers.Count
                                    If stationPtNumbers.Count > 0 Then
                                        ' Per file, the new numbers plus the group's existing ones
                                        ' become its IncludeNumbers ranges. New 10 and 11 with an
                                        ' existing 4 give 4,10-11.
                                        Dim ptsGrIdStationPt As ObjectId = GetPointGroup(fullJobName, PointType.Station)
                                        Using tran As Transaction = db.TransactionManager.StartTransaction
                                            Dim stPtsGroup As PointGroup = ptsGrIdStationPt.GetObject(OpenMode.ForRead)
                                            stationPtNumbers.AddRange(stPtsGroup.GetPointNumbers.ToList)
                                            Dim stPtsGroupStr As String = EnumerationToRanges(stationPtNumbers)
                                            Dim valStationQuery As New StandardPointGroupQuery With {.IncludeNumbers = stPtsGroupStr}
                                            With stPtsGroup
                                                .UpgradeOpen()
                                                .SetQuery(valStationQuery)
                                                .Update()
                                            End With
                                            tran.Commit()
                                        End Using
                                    End If
                                    If filePtNumbers.Count > 0 Then
                                        Dim ptsGrIdFilePt As ObjectId = GetPointGroup(fullJobName, PointType.FromFile)
                                        Using tran As Transaction = db.TransactionManager.StartTransaction
                                            Dim filePtsGroup As PointGroup = ptsGrIdFilePt.GetObject(OpenMode.ForRead)
                                            filePtNumbers.AddRange(filePtsGroup.GetPointNumbers.ToList)
                                            Dim filePtsGroupStr As String = EnumerationToRanges(filePtNumbers)
                                            Dim valFileQuery As New StandardPointGroupQuery With {.IncludeNumbers = filePtsGroupStr}
                                            With filePtsGroup
                                                .UpgradeOpen()
                                                .SetQuery(valFileQuery)
                                                .Update()
                                            End With
                                            tran.Commit()
                                        End Using
                                    End If
                                    If userPtNumbers.Count > 0 Then
                                        Dim ptsGrIdUserPt As ObjectId = GetPointGroup(fullJobName, PointType.UserInput)
                                        Using tran As Transaction = db.TransactionManager.StartTransaction
                                            Dim userPtsGroup As PointGroup = ptsGrIdUserPt.GetObject(OpenMode.ForRead)
                                            userPtNumbers.AddRange(userPtsGroup.GetPointNumbers.ToList)
                                            Dim userPtsGroupStr As String = EnumerationToRanges(userPtNumbers)
                                            Dim valUserQuery As New StandardPointGroupQuery With {.IncludeNumbers = userPtsGroupStr}
                                            With userPtsGroup
                                                .UpgradeOpen()
                                                .SetQuery(valUserQuery)
                                                .Update()
                                            End With
                                            tran.Commit()
                                        End Using
                                    End If
                                    If surveyPtNumbers.Count > 0 Then
                                        ' When two saved files share a job name, GetPointGroup
                                        ' finds the groups made for the first, and the second
                                        ' file's points are merged into them.
                                        Dim ptsGrIdSurveyPt As ObjectId = GetPointGroup(fullJobName, PointType.SurveyPoint)
                                        Using tran As Transaction = db.TransactionManager.StartTransaction
                                            Dim svPtsGroup As PointGroup = ptsGrIdSurveyPt.GetObject(OpenMode.ForRead)
                                            surveyPtNumbers.AddRange(svPtsGroup.GetPointNumbers.ToList)
                                            Dim svPtsGroupStr As String = EnumerationToRanges(surveyPtNumbers)
                                            Dim valSurveyPtsQuery As New StandardPointGroupQuery With {.IncludeNumbers = svPtsGroupStr}
                                            With svPtsGroup
                                                .UpgradeOpen()
                                                .SetQuery(valSurveyPtsQuery)
                                                .Update()
                                            End With
                                            tran.Commit()
                                        End Using
                                    End If
                                Next
                                ' Runs once, after all files have been imported.
                                app.ZoomExtents()
                                ed.WriteMessage(vbCrLf & "Завершено. Точек импортировано: " & ptsImported.ToString & ". ")
                            End If
                        Else
                            ' No 10NM job record arrived from the port, so no file was saved.
                            ed.WriteMessage("Завершено. Файлов импортировано: 0. ")
                        End If

                    End If
                End If
            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "*Прервано* Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Offers each port name as a command-line keyword and returns the chosen name. It returns NA
    ''' when the prompt ends in any other way, such as a cancel.
    ''' </summary>
    Public Function PortSelection(ports As String()) As String
        Dim pko As New PromptKeywordOptions("")
        pko.Message = vbCrLf & "Выберите COM-порт к которому подключен тахеометр: "
        For Each port In ports
            pko.Keywords.Add(port)
        Next
        pko.AllowNone = False
        Dim pkr As PromptResult = ed.GetKeywords(pko)
        Select Case pkr.Status
            Case PromptStatus.OK
                Return pkr.StringResult
            Case Else
                Return "NA"
        End Select
    End Function

    ''' <summary>
    ''' Chooses the points the same way as SDREXPORT but sends them through SendPointsToPort, and
    ''' shows that function's errMsg when it returns False.
    ''' </summary>
    <CommandMethod("SDREXPORTCOM")> 'Функционал экспорта в SDR33
    Public Sub SDREXPORTCOM()
        'Получаем указатели
        doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ed = doc.Editor
        db = doc.Database
        civilDoc = CivilApplication.ActiveDocument
        ' Reset for the same reason as in SDREXPORT: the dialog's choice arrives through these
        ' shared fields.
        exitThere = False
        getCustom = False
        ptGroupNames = Nothing 'необходимо сбрасывать значения в нуль
        ptGroupName = Nothing 'перед запуском процедуры
        Dim msgText As String = Nothing
        Dim selectedPoints As List(Of UInteger) = Nothing 'выбранные точки
        Try
            Using doc.LockDocument
                If civilDoc.CogoPoints.Count = 0 Then
                    ed.WriteMessage(vbCrLf & "В чертеже отсутствуют точки COGO? ")
                    Exit Sub
                End If
                If PointGroupsToArray(ptGroupNames, msgText) = False Then
                    ed.WriteMessage(vbCrLf & msgText) 'выводим сообщение об ошибке
                    Exit Sub
                End If

                Using tran As Transaction = db.TransactionManager.StartTransaction
                    Dim allPtsGroup As PointGroup = civilDoc.PointGroups.AllPointsPointGroupId.GetObject(OpenMode.ForRead)
                    allPtsGrName = allPtsGroup.Name
                    tran.Commit()
                End Using

                GetPoints()
                If exitThere = True Then
                    ed.WriteMessage(vbCrLf & "Операция прервана пользователем. ")
                    Exit Sub
                End If

                If getCustom = True Then
                    selectedPoints = PickPoints()
                    If selectedPoints.Count = 0 Then
                        ed.WriteMessage(vbCrLf & "*Прервано* Не выбраны точки для экспорта. ")
                        Exit Sub
                    End If
                End If

                ' A chosen group overrides any selection made in the drawing.
                If ptGroupName IsNot Nothing Then
                    Using tran As Transaction = db.TransactionManager.StartTransaction
                        Dim ptId As ObjectId, ptGr As PointGroup
                        'Находим выбранную группу для получения её номеров
                        For Each ptId In civilDoc.PointGroups
                            ptGr = tran.GetObject(ptId, OpenMode.ForRead)
                            If ptGroupName = ptGr.Name Then
                                If ptGr.PointsCount < 1 Then
                                    ed.WriteMessage(vbCrLf & "*Прервано* В указанной группе точек отсутвуют точки. ")
                                    Exit Sub
                                End If
                                selectedPoints = ptGr.GetPointNumbers.ToList 'заполняем список точек
                            End If
                        Next
                        tran.Commit()
                    End Using
                End If

                ' msgText is reused here; SendPointsToPort fills it only when it fails.
                If SendPointsToPort(selectedPoints, msgText) = False Then
                    ed.WriteMessage(vbCrLf & msgText)
                    Exit Sub
                End If

            End Using
        Catch ex As System.Exception
            ed.WriteMessage(vbCrLf & "*Прервано* Во время выполнения произошла ошибка. ")
            ed.WriteMessage(vbCrLf & ex.ToString)
        End Try
    End Sub

End Class

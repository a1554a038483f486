' Finds or creates the point group for each kind of imported point, and turns a list of point
' numbers into the range text that a point group query accepts. GetPointGroup derives the group
' name, description, style name and colour from the job name and the PointType. It reuses a group
' of that name, or creates one together with its point style if the style is missing.
' EnumerationToRanges sorts the numbers and folds consecutive runs into dash ranges separated by
' commas. The import commands call GetPointGroup first and then build that group's IncludeNumbers
' query from EnumerationToRanges.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Partial Public Class Commands

    Public Function GetPointGroup(jobName As String, ptType As PointType) As ObjectId
        Dim ptGroupName As String = Nothing 'новое имя группы точек
        Dim ptGroupDescr As String = Nothing
        Dim ptStyleName As String = Nothing
        Dim lblStyleId As ObjectId 'переменная для отладки
        Dim ptSColor As Integer
        ' Survey points go into a group named just after the job unless all point types are
        ' imported. For job KM12 the group is KM12 when only survey points are imported, and KM12
        ' - Съёмка otherwise.
        Select Case ptType 'создаём имя группы точек для измерений
            Case PointType.Station
                ptGroupName = jobName & " - Станции"
                ptGroupDescr = "Точки стояния."
                ptStyleName = "SDR33C3D - Станция"
                ptSColor = 1 'красный
            Case PointType.FromFile
                ptGroupName = jobName & " - ПК"
                ptGroupDescr = "Точки, созданные на компьютере."
                ptStyleName = "SDR33C3D - ПК"
                ptSColor = 3 'зелёный
            Case PointType.UserInput
                ptGroupName = jobName & " - Пользователь"
                ptGroupDescr = "Точки, введённые вручную."
                ptStyleName = "SDR33C3D - Пользователь"
                ptSColor = 2 'жёлтый
            Case PointType.SurveyPoint
                If My.Settings.ImportAllTypesOfPoints = True Then
                    ptGroupName = jobName & " - Съёмка"
                Else
                    ptGroupName = jobName
                End If
                ptGroupDescr = "Измеренные точки."
                ptStyleName = "SDR33C3D - Съёмка"
                ptSColor = 7 'белый
        End Select

        ' An existing group is returned unchanged, so its style and description keep what they
        ' had. Only a newly added group receives the settings below.
        Using tran As Transaction = db.TransactionManager.StartTransaction
            Dim ptIdGroup As ObjectId
            'проверяем наличие группы с таким именем
            If civilDoc.PointGroups.Contains(ptGroupName) = True Then
                For Each ptIdGroup In civilDoc.PointGroups 'если нашли группу, записываем её ID
                    Dim tmpPointGroup As PointGroup = ptIdGroup.GetObject(OpenMode.ForRead)
                    If tmpPointGroup.Name = ptGroupName Then
                        tran.Commit()
                        Return ptIdGroup
                    End If
                Next
            Else
                Dim ptGpId As ObjectId 'создаём новую группу и пишем её ID в переменную
                ptGpId = civilDoc.PointGroups.Add(ptGroupName)
                Dim ptGp As PointGroup = ptGpId.GetObject(OpenMode.ForWrite)

                Dim ptSId As ObjectId 'создаём переменную для ObjectID стиля точки
                ' An existing style of this name is reused as it is. Only a newly added style gets
                ' the X marker and the colour.
                If civilDoc.Styles.PointStyles.Contains(ptStyleName) = True Then
                    'если стиль существует, то присваиваем значение его id в переменную
                    For Each styleId As ObjectId In civilDoc.Styles.PointStyles
                        Dim tmpPointStyle As PointStyle = styleId.GetObject(OpenMode.ForRead)
                        If tmpPointStyle.Name = ptStyleName Then
                            ptSId = styleId
                        End If
                    Next
                Else 'если стиля не существует, то создаём его и пмссваиваем значение id в переменнук

                    ptSId = civilDoc.Styles.PointStyles.Add(ptStyleName)
                    Dim tmpPointStyle As PointStyle = ptSId.GetObject(OpenMode.ForWrite)
                    'задаём параметры стилю точки:
                    With tmpPointStyle
                        .MarkerType = PointMarkerDisplayType.UseCustomMarker
                        .CustomMarkerStyle = CustomMarkerType.CustomMarkerX
                        .CustomMarkerSuperimposeStyle = CustomMarkerSuperimposeType.None
                        ' ptSColor is an AutoCAD Color Index: 1 for stations, 3 for PC points, 2
                        ' for user points and 7 for survey points.
                        .GetMarkerDisplayStylePlan.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ptSColor)
                        .GetMarkerDisplayStylePlan.Visible = True
                        .GetMarkerDisplayStyleModel.Visible = True
                    End With
                End If
                With ptGp
                    .Description = ptGroupDescr
                    .PointStyleId = ptSId
                    .PointLabelStyleId = lblStyleId
                End With
                tran.Commit()
                Return ptGpId
            End If
            tran.Commit()
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' The list must hold at least one value, because numbers(0) is read first, and the caller's
    ''' list is sorted in place. Exactly two values are always joined by a comma, even when
    ''' consecutive: 4 and 5 give 4,5.
    ''' </summary>
    Public Function EnumerationToRanges(ByVal numbers As List(Of UInteger)) As String
        numbers.Sort()
        Dim firstNum As UInteger
        Dim strRanges As String = Nothing
        strRanges += numbers(0).ToString
        firstNum = numbers(0)
        Dim sep As String = Nothing
        Select Case numbers.Count
            Case 2
                sep = ","
                strRanges += sep & numbers(1).ToString
            Case Is > 2
                For i As Integer = 1 To numbers.Count - 1
                    ' firstNum holds the previous value, and a run continues while each value is
                    ' one more than it. Trace for 1,2,3,5: the run reaches 3, the gap at 5 appends
                    ' -3 and then ,5, giving 1-3,5. A repeated value breaks a run, so 1,1,2 gives
                    ' 1,1-2.
                    If numbers(i) - 1 = firstNum Then
                        sep = "-"
                        If i = numbers.Count - 1 Then
                            strRanges += sep & numbers(i).ToString
                        End If
                    Else
                        ' A run is open only when the previous step set sep to a dash. It is
                        ' closed with the previous value before the comma is added.
                        If sep = "-" Then
                            strRanges += sep & firstNum.ToString
                        End If
                        sep = ","
                        strRanges += sep & numbers(i).ToString
                    End If
                    firstNum = numbers(i)
                Next
        End Select

        Return strRanges
    End Function
End Class

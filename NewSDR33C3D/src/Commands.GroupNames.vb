' Adds the name of every point group in the active Civil document to ptsGroupNames for the export
' commands. It returns False with a reason in msg when there are no groups, when reading them
' fails, or when no name was collected.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Partial Public Class Commands

    Public Function PointGroupsToArray(ByRef ptsGroupNames As String(), ByRef msg As String) As Boolean

        Using tran As Transaction = db.TransactionManager.StartTransaction
            ' The message tells the user that the drawing appears to have no COGO points.
            If CivilApplication.ActiveDocument.PointGroups.Count = 0 Then
                msg = "В чертеже отсутствуют точки COGO? "
                Return False
            End If
            Dim ptGrId As ObjectId 'переменная для id группы точек
            Try 'добавляем в массив имена групп точек данного файла
                For Each ptGrId In CivilApplication.ActiveDocument.PointGroups
                    Dim ptGr As PointGroup = tran.GetObject(ptGrId, OpenMode.ForRead)
                    ptsGroupNames.Add(ptGr.Name)
                Next
            Catch ex As Exception 'возникли проблемы с получением данных
                msg = "Ошибка получения списка групп точек COGO. "
                Return False
            End Try
            If ptsGroupNames.Length < 1 Then
                msg = "В чертеже должна быть минимум 1 группа точек. "
                Return False
            End If
        End Using

        Return True
    End Function

End Class

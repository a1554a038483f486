Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.DatabaseServices

Partial Public Class Commands

    ''' <summary>
    ''' Modal: returns only after the dialog closes, leaving its choice in the shared fields.
    ''' </summary>
    Public Sub GetPoints()
        ptsDialog = New GetPointsDialog
        Application.ShowModalDialog(Core.Application.MainWindow.Handle, ptsDialog, False)
    End Sub

    ''' <summary>
    ''' The numbers of the COGO points that the user selects in the drawing. The list is empty when
    ''' nothing is selected or the prompt is cancelled.
    ''' </summary>
    Friend Shared Function PickPoints() As List(Of UInteger)
        Dim ptNumbers As New List(Of UInteger)
        Dim filter As New SelectionFilter({New TypedValue(DxfCode.Start, "AECC_COGO_POINT")})
        Dim psr As PromptSelectionResult = ed.GetSelection(filter)
        If psr.Status = PromptStatus.OK Then
            Using tran As Transaction = db.TransactionManager.StartTransaction
                For Each ptId As ObjectId In psr.Value.GetObjectIds
                    Dim cgPt As CogoPoint = tran.GetObject(ptId, OpenMode.ForRead)
                    ptNumbers.Add(cgPt.PointNumber)
                Next
                tran.Commit()
            End Using
        End If
        Return ptNumbers
    End Function

End Class

Imports Autodesk.AutoCAD.ApplicationServices

Partial Public Class Commands

    ''' <summary>
    ''' Modal: returns only after the dialog closes, leaving its choice in the shared fields.
    ''' </summary>
    Public Sub GetPoints()
        ptsDialog = New GetPointsDialog
        Application.ShowModalDialog(Core.Application.MainWindow.Handle, ptsDialog, False)
    End Sub

End Class

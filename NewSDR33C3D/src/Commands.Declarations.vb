Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices

Partial Public Class Commands
    ''' <summary>
    ''' Shared across all commands and documents. Each command sets them at its start, and the
    ''' helpers in the other files read them.
    ''' </summary>
    Friend Shared doc As Document
    Friend Shared ed As Editor
    Friend Shared db As Database
    Friend Shared app As Object 'application
    Friend Shared civilDoc As CivilDocument 'текущий документ Civil
    Friend Shared ptGroupNames() As String 'имена групп точек
    Friend Shared ptGroupName As String 'имя выбранной группы точек
    ''' <summary>
    ''' Set by the points dialog on cancel. The export commands stop when it is True.
    ''' </summary>
    Friend Shared exitThere As Boolean 'нужно ли выходить из программы
    Friend Shared ptsDialog As GetPointsDialog = Nothing 'форма для указания в чертеже точек для экспорта
    Friend Shared allPtsGrName As String = Nothing
    ''' <summary>
    ''' Set by the points dialog when the user chose to pick points in the drawing.
    ''' </summary>
    Friend Shared getCustom As Boolean = False
End Class

Partial Public Class Commands
    Friend Enum ExportType As UInteger
        FromSelection
        All
        FromGroup
    End Enum
    ''' <summary>
    ''' Selects the group name suffix, point style and marker color in GetPointGroup.
    ''' </summary>
    Public Enum PointType As Integer
        Station
        SurveyPoint
        UserInput
        FromFile
    End Enum
End Class

' Returns True only when the string is non-empty and each character, checked one at a time with
' InStr, is one of 0 to 9. Null and empty input give False.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles

Partial Public Class Commands

    Friend Shared Function OnlyDigits(str As String) As Boolean
        If str = "" Then
            Return False
        End If
        Dim i As Integer
        For i = 1 To str.Length()
            If InStr(1, "0123456789", Mid$(str, i, 1)) = 0 Then
                Return False
            End If
        Next i
        Return True
    End Function

End Class

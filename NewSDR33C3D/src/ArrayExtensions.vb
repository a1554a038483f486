Imports System.Runtime.CompilerServices

Friend Module ArrayExtensions

    ''' <summary>
    ''' Appends a value to the array, which may still be Nothing, and replaces the caller's array.
    ''' </summary>
    <Extension()>
    Friend Sub Add(ByRef array As String(), value As String)
        If array Is Nothing Then
            ReDim array(0)
        Else
            ReDim Preserve array(array.Length)
        End If
        array(array.Length - 1) = value
    End Sub

End Module

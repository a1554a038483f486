Imports System.Windows.Forms
Imports Autodesk.AutoCAD
Imports AcadApplication = Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.Civil.DatabaseServices
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens drawings in the stand-in host with the plug-in loaded, types at its prompt and reads the
''' drawing back.
''' </summary>
Friend Module TestDrawing

    Friend Const Header As String = "00NMSDR33 V04-04.02     14-Dec-26 19:51 111111"

    ''' <summary>A point record: the tag, then 16-character fields.</summary>
    Friend Function Record(tag As String, ParamArray fields As String()) As String
        Return tag & String.Concat(fields.Select(Function(f) f.PadRight(16)))
    End Function

    ''' <summary>Two stations (one with a code), three survey points (one without elevation, one with a code), one 08KI and one 08XD point.</summary>
    Friend Function Job(name As String) As String()
        Return {Header, "10NM" & name.PadRight(12) & "121111",
            Record("02TP", "ST1", "1000.000", "2000.000", "100.000", "", ""),
            Record("02TP", "ST2", "1010.000", "2010.000", "101.000", "", "tr"),
            Record("08TP", "1", "1001.000", "2001.000", "99.500", "", ""),
            Record("08TP", "2", "1002.000", "2002.000", "", "", ""),
            Record("08TP", "p3", "1003.000", "2003.000", "98.000", "kr", ""),
            Record("08KI", "U1", "1004.000", "2004.000", "97.000"),
            Record("08XD", "F1", "1005.000", "2005.000", "96.000")}
    End Function

    Friend Function WriteFile(lines As String()) As String
        Dim path = IO.Path.GetTempFileName()
        File.WriteAllText(path, String.Join(vbCrLf, lines) & vbCrLf)
        Return path
    End Function

    Friend Sub Open()
        Host.Open(GetType(NewSDR33C3D.Commands).Assembly)
    End Sub

    ''' <summary>Types the lines at the host's prompt and returns what it printed.</summary>
    Friend Function TypeLines(ParamArray lines As String()) As String
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf))
        Dim output As New StringWriter
        Console.SetOut(output)
        Host.Run()
        Return output.ToString
    End Function

    Friend Function Points() As CogoPoint()
        Return AcadApplication.DocumentManager.MdiActiveDocument.Database.Objects.OfType(Of CogoPoint).ToArray
    End Function

    ''' <summary>Each point group's name with its point numbers, as "1,2,3".</summary>
    Friend Function Groups() As Dictionary(Of String, String)
        Return AcadApplication.DocumentManager.MdiActiveDocument.Database.Objects.OfType(Of PointGroup) _
            .ToDictionary(Function(g) g.Name, Function(g) String.Join(",", g.GetPointNumbers.OrderBy(Function(n) n)))
    End Function

    ''' <summary>Answers the next modal form once it shows, as a user would.</summary>
    Private Sub WhenFormShows(answer As Action(Of Control.ControlCollection))
        Dim handler As EventHandler = Nothing
        handler = Sub()
                      Dim form = System.Windows.Forms.Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible)
                      If form Is Nothing Then Return
                      RemoveHandler System.Windows.Forms.Application.Idle, handler
                      answer(form.Controls)
                  End Sub
        AddHandler System.Windows.Forms.Application.Idle, handler
    End Sub

    ''' <summary>
    ''' Answers the points dialog: checks the option whose text is given (none for Cancel), picks
    ''' the group in the list, and presses the button.
    ''' </summary>
    Friend Sub AnswerDialog(Optional choice As String = Nothing, Optional group As String = Nothing)
        WhenFormShows(Sub(controls)
                          If choice IsNot Nothing Then
                              controls.OfType(Of RadioButton).Single(Function(c) c.Text = choice).Checked = True
                          End If
                          If group IsNot Nothing Then
                              controls.OfType(Of ComboBox).Single.SelectedItem = group
                          End If
                          controls.OfType(Of Button).Single(Function(c) c.Text = If(choice Is Nothing, "Отмена", "OK")).PerformClick()
                      End Sub)
    End Sub

    ''' <summary>Answers the folder dialog: opens the home folder in its tree, picks the subfolder and presses OK.</summary>
    Friend Sub AnswerFolderDialog(folderName As String)
        WhenFormShows(Sub(controls)
                          Dim tree = controls.OfType(Of TreeView).Single
                          Dim home = tree.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Personal")
                          home.Expand()
                          tree.SelectedNode = home.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = folderName)
                          controls.OfType(Of Button).Single(Function(c) c.Text = "OK").PerformClick()
                      End Sub)
    End Sub

    ''' <summary>Starts the stand-in instrument at the other end of the default port.</summary>
    Friend Function Instrument(mode As String, file As String) As Process
        Dim script = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/serial/instrument.sh")
        Return Cable("sh", script & " " & mode & " " & file)
    End Function

    ''' <summary>Starts a program that links the default port, and waits until the link is there.</summary>
    Friend Function Cable(program As String, arguments As String) As Process
        Dim started = Process.Start(program, arguments)
        While Not IO.File.Exists("/dev/ttyUSB0")
            Threading.Thread.Sleep(100)
        End While
        Return started
    End Function

End Module

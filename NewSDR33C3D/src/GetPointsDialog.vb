Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Asks which points to export: points picked in the drawing, all points, or the points of one
''' group. On closing it leaves the choice in the shared fields that the export commands read.
''' </summary>
Public Class GetPointsDialog
    Inherits Form

    Private ReadOnly rbSelection As New RadioButton With {.Text = "Указать точки в чертеже", .Tag = Commands.ExportType.FromSelection,
        .Location = New Point(12, 12), .Width = 290, .Checked = True}
    Private ReadOnly rbAll As New RadioButton With {.Text = "Все точки чертежа", .Tag = Commands.ExportType.All,
        .Location = New Point(12, 38), .Width = 290}
    Private ReadOnly rbGroup As New RadioButton With {.Text = "Точки группы:", .Tag = Commands.ExportType.FromGroup,
        .Location = New Point(12, 64), .Width = 290}
    Private ReadOnly cbGroups As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList,
        .Location = New Point(30, 90), .Width = 278, .Enabled = False}
    Private ReadOnly btnOk As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(152, 130)}
    Private ReadOnly btnCancel As New Button With {.Text = "Отмена", .DialogResult = DialogResult.Cancel, .Location = New Point(233, 130)}

    Public Sub New()
        Text = "Экспорт точек"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(320, 165)
        AcceptButton = btnOk
        CancelButton = btnCancel
        cbGroups.Items.AddRange(Commands.ptGroupNames)
        If cbGroups.Items.Count > 0 Then
            cbGroups.SelectedIndex = 0
        End If
        AddHandler rbGroup.CheckedChanged, Sub() cbGroups.Enabled = rbGroup.Checked
        Controls.AddRange({rbSelection, rbAll, rbGroup, cbGroups, btnOk, btnCancel})
    End Sub

    ''' <summary>
    ''' OK sets getCustom or ptGroupName for the chosen kind. Cancel, or closing the form, sets
    ''' exitThere.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If DialogResult <> DialogResult.OK Then
            Commands.exitThere = True
            Exit Sub
        End If
        Dim choice = {rbSelection, rbAll, rbGroup}.First(Function(rb) rb.Checked)
        Select Case CType(choice.Tag, Commands.ExportType)
            Case Commands.ExportType.FromSelection
                Commands.getCustom = True
            Case Commands.ExportType.All
                Commands.ptGroupName = Commands.allPtsGrName
            Case Commands.ExportType.FromGroup
                Commands.ptGroupName = CStr(cbGroups.SelectedItem)
        End Select
    End Sub

End Class

''' <summary>
''' A result window: shows ResultList in a grid; Save writes it as CSV, with PostFix in the file
''' name, beside the INI file.
''' </summary>
Public Class frmResult
    Inherits Form

    Public ResultList As clsItemList
    Public PostFix As String = ""
    Friend grdResult As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
    Friend WithEvents cmdSave As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}

    Public Sub New()
        Size = New Size(1000, 500)
        Controls.AddRange({grdResult, cmdSave})
    End Sub

    ''' <summary>Starts a fresh, empty result list.</summary>
    Public Sub Init()
        ResultList = New clsItemList
        grdResult.DataSource = ResultList.Table
    End Sub

    Public Sub SetOptimalColWidth()
        grdResult.AutoResizeColumns()
    End Sub

    ''' <summary>Writes the table as CSV and returns the file's path.</summary>
    Public Function Save() As String
        Dim szFile As String = Path.Combine(Path.GetDirectoryName(gszINIFile), Format(Now, "yyyyMMdd_HHmmss") & "_" & PostFix & ".csv")
        Dim szLines As New List(Of String) From {String.Join(",", ResultList.Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}
        For Each row As DataRow In ResultList.Table.Rows
            szLines.Add(String.Join(",", row.ItemArray))
        Next
        File.WriteAllLines(szFile, szLines)
        Return szFile
    End Function

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click
        MsgBox("Saved: " & Save(), MsgBoxStyle.Information, Text)
    End Sub

End Class

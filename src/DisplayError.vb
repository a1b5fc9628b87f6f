''' <summary>
''' The dialog ResolutionError.detailedError shows: where the error occurred, its message and a
''' button that closes it.
''' </summary>
Public Class DisplayError
    Inherits System.Windows.Forms.Form

    Friend WithEvents LblWhereErrorOccured As New Label With {.Location = New Point(12, 12), .Size = New Size(460, 32), .Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Bold)}
    Friend WithEvents LblDetailedErrorMsg As New Label With {.Location = New Point(12, 50), .Size = New Size(460, 160)}
    ''' <summary>
    ''' DialogResult OK lets a click close the form when it is shown with ShowDialog, which then
    ''' returns OK, so no Click handler is needed.
    ''' </summary>
    Friend WithEvents BtnClose As New Button With {.Location = New Point(397, 220), .Size = New Size(75, 25), .Text = "Close", .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "Error"
        Me.ClientSize = New Size(484, 257)
        ' The fixed positions of the labels and button assume this size, which the user cannot
        ' change.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Controls.AddRange(New Control() {LblWhereErrorOccured, LblDetailedErrorMsg, BtnClose})
        ' Pressing Enter closes the dialog too.
        Me.AcceptButton = BtnClose
    End Sub
End Class

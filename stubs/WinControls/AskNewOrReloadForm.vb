' Stand-in for the dialog of the same name in the maker's control library
' Dekodi.GUI.WinControls, which cannot be had: only what xmlDBManager calls.
Imports System.Drawing
Imports System.Windows.Forms

Namespace AskNewOrReloadForm

    ''' <summary>
    ''' Shows the message and closes with Yes (neue Datenbank anlegen), No (anderes Verzeichnis
    ''' wählen) or Cancel (abbrechen).
    ''' </summary>
    Public Class AskNewOrReloadForm
        Inherits Form

        Public Sub New(Message As String)
            Text = "Keine Anwendungsdatenbank gefunden"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            MinimizeBox = False
            MaximizeBox = False
            ClientSize = New Size(480, 230)

            Dim lblMessage As New Label With {.Text = Message, .Location = New Point(12, 12), .Size = New Size(456, 160)}
            Controls.Add(lblMessage)
            AddButton("Neue Datenbank anlegen", DialogResult.Yes, 12)
            AddButton("Anderes Verzeichnis", DialogResult.No, 168)
            CancelButton = AddButton("Abbrechen", DialogResult.Cancel, 324)
        End Sub

        Private Function AddButton(Caption As String, Result As DialogResult, Left As Integer) As Button
            Dim btn As New Button With {.Text = Caption, .DialogResult = Result, .Location = New Point(Left, 186), .Size = New Size(144, 30)}
            Controls.Add(btn)
            Return btn
        End Function

    End Class

End Namespace

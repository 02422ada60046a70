' Stand-in for the progress form of the same name in the maker's control library
' Dekodi.GUI.WinControls, which cannot be had: only what xmlDBManager calls.
Imports System.Drawing
Imports System.Windows.Forms

Namespace DefaultLoadingOrSavingProgressForm

    Namespace Enums
        Public Enum ProgressState
            Loading
            Saving
        End Enum
    End Namespace

    ''' <summary>
    ''' A small window that says the data is being loaded or saved. Closed sooner than
    ''' MinimumShowTime milliseconds after it was shown, it stays up for the rest of that time.
    ''' </summary>
    Public Class DefaultLoadingOrSavingProgressForm
        Inherits Form

        Private MyMinimumShowTime As Integer
        Private MyShownSince As New Stopwatch

        Public Sub New(MinimumShowTime As Integer, State As Enums.ProgressState)
            MyMinimumShowTime = MinimumShowTime
            Text = "Bitte warten"
            FormBorderStyle = FormBorderStyle.FixedToolWindow
            StartPosition = FormStartPosition.CenterScreen
            ControlBox = False
            ClientSize = New Size(300, 60)
            Dim lblState As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
            lblState.Text = If(State = Enums.ProgressState.Loading, "Die Daten werden geladen ...", "Die Daten werden gespeichert ...")
            Controls.Add(lblState)
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            If Visible AndAlso Not MyShownSince.IsRunning Then
                MyShownSince.Start()
                Refresh()
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            While MyShownSince.IsRunning AndAlso MyShownSince.ElapsedMilliseconds < MyMinimumShowTime
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace

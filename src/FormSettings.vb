''' <summary>
''' The settings window. It shows wsoptions when it opens, and OK writes the controls back.
''' </summary>
Public Class FormSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load reads every value from it, so it must be set before the form is shown; Cancel writes
    ''' nothing back into it.
    ''' </summary>
    Public wsoptions As WinSleeperAppcontext.WinSleeperOptions

    ' Minutes without input, up to one day.
    Private NumericUpDown1 As New NumericUpDown With {.Minimum = 1, .Maximum = 1440, .Location = New Point(200, 12)}
    ' The index follows the entries: 0 = PowerState.Suspend, 1 = PowerState.Hibernate.
    Private ComboBox1 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(200, 42)}
    ''' <summary>
    ''' The program list is stored exactly as typed, with no trimming and no check of the
    ''' separators.
    ''' </summary>
    Private TextBox1 As New TextBox With {.Location = New Point(12, 96), .Width = 308}
    Private CheckBox1 As New CheckBox With {.Text = "Nicht im Vollbildmodus", .Location = New Point(12, 126), .Width = 308}
    Private WithEvents Button1 As New Button With {.Text = "OK", .Location = New Point(164, 160)}
    Private WithEvents Button2 As New Button With {.Text = "Abbrechen", .Location = New Point(245, 160)}

    Public Sub New()
        MyBase.New()
        ' The entry order must match the mapping in Load and in OK: index 1 is Hibernate, and any
        ' other index is Suspend.
        ComboBox1.Items.AddRange(New Object() {"Standby", "Ruhezustand"})
        Me.Text = "WinSleeper Einstellungen"
        Me.ClientSize = New Size(332, 195)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        ' Each label sits 2 pixels below the control it names, for example 14 against the numeric
        ' box at 12, so that the texts line up.
        Me.Controls.AddRange(New Control() {NewLabel("Minuten ohne Eingabe:", 14), NumericUpDown1, NewLabel("Modus:", 44), ComboBox1,
            NewLabel("Programme (ohne .exe, getrennt durch |):", 74), TextBox1, CheckBox1, Button1, Button2})
    End Sub

    Private Function NewLabel(ByVal text As String, ByVal top As Integer) As Label
        Return New Label With {.Text = text, .Location = New Point(12, top), .AutoSize = True}
    End Function

    Private Sub FormSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A stored timeout outside 1 to 1440 makes this assignment throw, because NumericUpDown
        ' rejects values beyond its Minimum and Maximum.
        NumericUpDown1.Value = wsoptions.timeout
        ' Any stored mode other than Hibernate shows as Standby.
        ComboBox1.SelectedIndex = IIf(wsoptions.standbymode = PowerState.Hibernate, 1, 0)
        TextBox1.Text = wsoptions.processes
        CheckBox1.Checked = wsoptions.notinfullscreen
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        wsoptions.timeout = NumericUpDown1.Value
        ' Index 0, or -1 if nothing were selected, maps to Suspend.
        wsoptions.standbymode = IIf(ComboBox1.SelectedIndex = 1, PowerState.Hibernate, PowerState.Suspend)
        wsoptions.processes = TextBox1.Text
        wsoptions.notinfullscreen = CheckBox1.Checked
        ' DialogResult tells the opener which button ended the form; Close still runs, so a form
        ' that was opened without ShowDialog closes as well.
        Me.DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class

Namespace Calibration
Public Class Form1
    Dim globalFiles As New ArrayList
    Dim filePath As String = ""
    Dim dArr As New ArrayList
    Dim target_value As String
    Dim counter As Integer = 0
    Dim charge_found As Boolean = False
    Dim line_holder As String
    Dim partsArr As String()
    Dim double_value As Double
    Dim largest_value As Double = 0
    Dim fileName As String = ""
    Dim fileExtension As String = ""
    Private Sub btn_browse_Click(sender As Object, e As EventArgs) Handles btn_browse.Click
        Using ofd As OpenFileDialog = New OpenFileDialog
            ofd.Multiselect = True
            If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim files = ofd.FileNames
                For Each file In files
                    ' Selections accumulate across Browse clicks until they are calibrated.
                    globalFiles.Add(file)
                Next
            End If
        End Using
    End Sub

    Private Sub btn_calibrate_Click(sender As Object, e As EventArgs) Handles btn_calibrate.Click
        If globalFiles.Count <= 0 Or tb_additive_value.Text.Equals("") Or tb_largest_value.Text.Equals("") Then
            MessageBox.Show("All Fields Required")
        Else
            btn_browse.Enabled = False
            btn_calibrate.Enabled = False
            tb_additive_value.Enabled = False
            tb_largest_value.Enabled = False
            lbl_processing.Visible = True
            ' Forces a repaint before the loop blocks the UI thread.
            Me.Update()

            For Each file As Object In globalFiles
                filePath = file
                fileName = IO.Path.GetFileNameWithoutExtension(filePath)
                fileExtension = IO.Path.GetExtension(filePath)
                ' The copy is written beside the source file.
                Dim sw As IO.StreamWriter = New IO.StreamWriter(IO.Path.Combine(IO.Path.GetDirectoryName(filePath), fileName & "_Calibrated" & fileExtension))
                Dim sr As IO.StreamReader
                sr = IO.File.OpenText(filePath)
                charge_found = False
                Do While sr.Peek <> -1
                    line_holder = sr.ReadLine()
                    ' This flag is a form field; it is cleared at the start of each file and by an
                    ' END IONS line.
                    If charge_found = True Then
                        If line_holder.Contains("END IONS") = False Then
                            largest_value = tb_largest_value.Text()
                            ' Only the first space- or tab-separated field is shifted; the rest of
                            ' the line is kept. With offset 0.5 and limit 1000, "500.25 1200"
                            ' becomes "500.75 1200".
                            partsArr = line_holder.Split(" "c, ControlChars.Tab)
                            ' A line whose first field is not a number is copied unchanged.
                            ' The limit is inclusive, so a value equal to it is shifted.
                            If Double.TryParse(partsArr(0), double_value) AndAlso largest_value >= double_value Then
                                double_value = double_value + tb_additive_value.Text()
                                sw.WriteLine(double_value.ToString + line_holder.Substring(partsArr(0).Length))
                            Else
                                sw.WriteLine(line_holder)
                            End If
                        Else
                            charge_found = False
                            sw.WriteLine(line_holder)
                        End If
                    Else
                        sw.WriteLine(line_holder)
                    End If
                    ' Checked after the line is written, so the CHARGE line itself is copied
                    ' unchanged and shifting starts on the next line.
                    If line_holder.Contains("CHARGE") = True Then
                        charge_found = True
                    End If
                Loop
                sr.Close()
                sr.Dispose()
                sw.Close()
                sw.Dispose()
                btn_browse.Enabled = True
                btn_calibrate.Enabled = True
                tb_additive_value.Enabled = True
                tb_largest_value.Enabled = True
                lbl_processing.Visible = False
            Next
            globalFiles.Clear()
            MessageBox.Show("File(s) Calibrated")
        End If
    End Sub
    ''' <summary>
    ''' Allows digits, '.', backspace and '-'.
    ''' </summary>
    Private Sub tb_additive_value_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tb_additive_value.KeyPress
        'This  section of code checks the keypress input
        If (Asc(e.KeyChar) >= 48 And Asc(e.KeyChar) <= 57 Or
                Asc(e.KeyChar) = 46 Or Asc(e.KeyChar) = 8 Or Asc(e.KeyChar) = 45) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub tb_largest_value_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tb_largest_value.KeyPress
        'This section of code checks the keypress input
        If (Asc(e.KeyChar) >= 48 And Asc(e.KeyChar) <= 57 Or
                Asc(e.KeyChar) = 46 Or Asc(e.KeyChar) = 8 Or Asc(e.KeyChar) = 45) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace

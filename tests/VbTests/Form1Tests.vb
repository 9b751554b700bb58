' Drives Form1 as the program shows it; a timer answers the dialog that a click opens.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own new random folder under the temp path, so source files and
    ''' calibrated copies from one test never meet another's.
    ''' </summary>
    ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ReadOnly form As New Calibration.Form1()
    Dim message As String

    Public Sub New()
        ' Any relative path the program resolves then lands inside this test's folder.
        Environment.CurrentDirectory = dir
        ' The form must be shown, because PerformClick does nothing on a button that cannot be
        ' selected.
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Sub Click(name As String, answer As Action(Of Form))
        ' A modal dialog blocks this thread in its own message loop, and the timer still ticks
        ' inside that loop. Every 100 ms the handler looks for an open form other than the main
        ' one, stops itself and passes that form to the answer.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each o As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If o IsNot form Then t.Stop() : answer(o)
                               Next
                           End Sub
        t.Start()
        CType(form.Controls(name), Button).PerformClick()
        ' Stopping here means a click that opened no dialog leaves no timer running into the next
        ' click.
        t.Stop()
    End Sub

    Sub Browse(file As String)
        Click("btn_browse", Sub(d)
                                ' Putting the path into the dialog's editable combo box and
                                ' pressing Open chooses the file as a user would.
                                d.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
                                d.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                            End Sub)
    End Sub

    Sub Calibrate(additive As String, largest As String)
        form.Controls("tb_additive_value").Text = additive
        form.Controls("tb_largest_value").Text = largest
        ' This reset makes message stay Nothing when no dialog appears, so a text from an earlier
        ' call cannot pass an assertion.
        message = Nothing
        Click("btn_calibrate", Sub(m)
                                   ' The message box text is read by reflection from its
                                   ' non-public msgbox_text field.
                                   message = m.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m)
                                   m.Close()
                               End Sub)
    End Sub

    Function Source(name As String, ParamArray lines As String()) As String
        ' Sources go in an "in" subfolder, and the tests expect the calibrated copy beside each
        ' one with "_Calibrated" added to its name.
        Dim file = Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "in")).FullName, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Fact>
    Public Sub CalibrateShiftsValuesUpToTheLimitInCopiesOfEveryChosenFile()
        ' With additive 0.5 and limit 1000, "100.5 10 x" becomes 101 and "1000 20" becomes 1000.5,
        ' so the limit is inclusive. "1500.25" is left as it is, as are "99 1" after END IONS and
        ' the header lines.
        Browse(Source("a.mgf", "BEGIN IONS", "PEPMASS=500 100", "CHARGE=2+", "RTINSECONDS=12", "", "100.5 10 x", "300" & vbTab & "4",
                      "1000 20", "1500.25 30", "END IONS", "99 1", "BEGIN IONS", "CHARGE=3+", "-2 5", "END IONS"))
        ' This file has no BEGIN IONS line, yet "200 5" still becomes "200.5".
        Browse(Source("b.mgf", "CHARGE=1+", "200 5", "END IONS"))
        Calibrate("0.5", "1000")

        Assert.Equal("File(s) Calibrated", message)
        Assert.Equal({"BEGIN IONS", "PEPMASS=500 100", "CHARGE=2+", "RTINSECONDS=12", "", "101 10 x", "300.5" & vbTab & "4",
                      "1000.5 20", "1500.25 30", "END IONS", "99 1", "BEGIN IONS", "CHARGE=3+", "-1.5 5", "END IONS"},
                     IO.File.ReadAllLines(Path.Combine(dir, "in", "a_Calibrated.mgf")))
        Assert.Equal({"CHARGE=1+", "200.5 5", "END IONS"}, IO.File.ReadAllLines(Path.Combine(dir, "in", "b_Calibrated.mgf")))
    End Sub

    <Fact>
    Public Sub CalibratingAgainTakesOnlyTheFilesChosenSince()
        Browse(Source("a.mgf", "CHARGE=2+", "100 1", "END IONS"))
        Calibrate("0.5", "1000")
        Browse(Source("b.mgf", "CHARGE=2+", "200 1", "END IONS"))
        Calibrate("1", "1000")

        ' If a had been calibrated again with 1, its copy would read 101, so 100.5 shows that it
        ' was left untouched.
        Assert.Equal({"CHARGE=2+", "100.5 1", "END IONS"}, IO.File.ReadAllLines(Path.Combine(dir, "in", "a_Calibrated.mgf")))
        Assert.Equal({"CHARGE=2+", "201 1", "END IONS"}, IO.File.ReadAllLines(Path.Combine(dir, "in", "b_Calibrated.mgf")))
    End Sub

    <Fact>
    Public Sub CalibrateWithoutAFileOrAValueWritesNothing()
        ' No file has been chosen yet.
        Calibrate("0.5", "1000")
        Assert.Equal("All Fields Required", message)

        Browse(Source("a.mgf", "CHARGE=2+", "1 1", "END IONS"))
        Calibrate("", "1000")
        Assert.Equal("All Fields Required", message)
        Calibrate("0.5", "")
        Assert.Equal("All Fields Required", message)
        ' Only the source is left, so none of the refused calibrations wrote a copy.
        Assert.Equal({Path.Combine(dir, "in", "a.mgf")}, Directory.GetFiles(Path.Combine(dir, "in")))
    End Sub

    <Fact>
    Public Sub NumberBoxesTakeOnlyDigitsPointMinusAndBackspace()
        ' Invoking OnKeyPress raises the box's KeyPress handlers directly, without keyboard focus.
        Dim onKeyPress = GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each box In {"tb_additive_value", "tb_largest_value"}
            ' ChrW(8) is backspace. The seven characters after it must be marked Handled, which
            ' rejects them, and all the others must pass.
            For Each c In "0123456789.-" & ChrW(8) & "a +,/:e"
                Dim e As New KeyPressEventArgs(c)
                onKeyPress.Invoke(form.Controls(box), {e})
                Assert.True(e.Handled = "a +,/:e".Contains(c), box & " " & AscW(c))
            Next
        Next
    End Sub
End Class

Option Strict Off

' File > Settings...
Public Class SettingsTests
    ' Opens the dialog and runs the steps in it.
    Private Sub InDialog(ByVal ParamArray steps() As Func(Of Boolean))
        ' The first step waits until the dialog is visible, and the given steps follow on later
        ' ticks. They are queued before the click because they must run while the click keeps the
        ' dialog open.
        Ui.Run(Sub()
                   Ui.Script(Function() Ui.Settings.Visible)
                   Ui.Script(steps)
                   Ui.Main.mnuSettings.PerformClick()
               End Sub)
    End Sub

    Private Sub SetValue(ByVal lRow As Integer, ByVal szValue As String)
        ' Rows are addressed by position. Column 1 holds the value and column 2 the unit.
        Ui.Settings.dgvSettings.Rows(lRow).Cells(1).Value = szValue
    End Sub

    <Fact> Public Sub OK_ChecksSavesAndAppliesTheValues()
        Dim szFile As String = Ui.Start()
        InDialog(Ui.Act(Sub()
                            Ui.Settings.cmbExpType.SelectedIndex = 1
                            SetValue(6, "2000;1000")
                            SetValue(2, "3")
                            SetValue(12, "100;200")
                            Ui.Settings.cmdOK.PerformClick()
                        End Sub))
        Assert.Empty(Ui.Messages)
        Assert.Contains("Pulse Period=2000;1000", File.ReadAllLines(szFile))
        ' The first pass checks the values that OK applied. The second pass checks them again
        ' after OnLoad and LoadSettings have read the saved file back.
        For lRun As Integer = 1 To 2
            Assert.Equal({2000.0, 1000.0}, Config.gPP)
            Assert.Equal(3, Config.glTrapNumber)
            Assert.Equal(1, glExpType)
            ' the next start reads them back
            Ui.Run(Sub()
                       ExpSuite.Events.OnLoad()
                       Ui.Settings.LoadSettings(szFile)
                   End Sub)
        Next lRun
        Ui.Click(Ui.Main.mnuCreateItemList)
        ' The count follows from the value lists set in the dialog, so it also shows that the
        ' applied values reach item list creation.
        Assert.Equal(2 * 3 * 2 * 5 * 5 * 2, ItemList.ItemCount)
    End Sub

    <Fact> Public Sub OK_RefusesValuesThatBreakTheirRule_CancelKeepsAll()
        Dim szFile As String = Ui.Start()
        Dim szBefore As String = File.ReadAllText(szFile)
        ' Each case breaks one row, clicks OK, records whether the dialog stayed open, and then
        ' restores the old value. This way each later case fails only on its own row.
        Dim cases = {(5, "0", "Trapezoid Length: must be at least 1 ('0')"),
                     (5, "125;3000", "Trapezoid Length: must not exceed 2500 ('3000')"),
                     (6, "20000;1x", "Pulse Period: must hold numbers only ('1x')"),
                     (11, "", "Order: must not be empty")}
        Dim blnOpen As New List(Of Boolean)
        InDialog(cases.Select(Function(c) Ui.Act(Sub()
                                                      Dim szOld As String = Ui.Settings.dgvSettings.Rows(c.Item1).Cells(1).Value
                                                      SetValue(c.Item1, c.Item2)
                                                      Ui.Settings.cmdOK.PerformClick()
                                                      blnOpen.Add(Ui.Settings.Visible)
                                                      SetValue(c.Item1, szOld)
                                                  End Sub)).Concat({Ui.Act(Sub()
                                                                               SetValue(2, "7")
                                                                               Ui.Settings.cmdCancel.PerformClick()
                                                                           End Sub)}).ToArray())
        ' Each refusal shows one message, ending with a line break.
        Assert.Equal(cases.Select(Function(c) c.Item3 & vbCrLf), Ui.Messages)
        Assert.Equal({True, True, True, True}, blnOpen)
        ' The file is unchanged, so no refused OK wrote anything.
        Assert.Equal(szBefore, File.ReadAllText(szFile))
        Assert.Equal(1, Config.glTrapNumber)
        Assert.Equal("1", gconstExp(2).varValue)
    End Sub

    <Fact> Public Sub ExpTypeChange_FitsTheTextsOfTypeDependentVariables()
        Ui.Start()
        Dim szTexts As New List(Of String)
        ' Describe selects a type and then the row's name cell, and records the description label
        ' and the unit cell as they stand for that type.
        Dim Describe = Sub(lType As Integer, lRow As Integer)
                           Ui.Settings.cmbExpType.SelectedIndex = lType
                           Ui.Settings.dgvSettings.CurrentCell = Ui.Settings.dgvSettings.Rows(lRow).Cells(0)
                           szTexts.Add(Ui.Settings.lblDescription.Text & "|" & Ui.Settings.dgvSettings.Rows(lRow).Cells(2).Value)
                       End Sub
        InDialog(Ui.Act(Sub()
                            ' The same row shows different texts under different types. Row 6
                            ' reads as a bandwidth under type 4 and as a pulse period under type
                            ' 0. Row 12 gains a "not used" note under type 0.
                            Describe(4, 6)
                            Describe(3, 12)
                            Describe(0, 12)
                            Describe(0, 6)
                            Ui.Settings.cmdCancel.PerformClick()
                        End Sub))
        Assert.Equal({"Sets the bandwidths of the noise.|Hz", "Sets the interval of jitter.|us",
                      "Sets the interval of jitter. Not used in this experiment type.|us",
                      "Sets the period of pulses in the pulse train.|us"}, szTexts)
    End Sub
End Class

''' <summary>
''' Windows form that runs three steps: importing station series, computing cascade parameters from
''' a daily station file, and disaggregating input data for one station at given coordinates. Browse
''' buttons fill the path text boxes through Kalibrator.getFile, and the run buttons read those
''' boxes, so a path must be present before a step starts. Every run is wrapped in FormularStatus
''' calls: a red busy label first, a green ready label after.
''' </summary>
Public Class frmControl

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
        Me.FormularStatus(False)
        Kalibrator.importSeries(txtPath.Text)
        Me.FormularStatus(True)
    End Sub
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        txtPath.Text = Kalibrator.getFile("Stationen", 1)
    End Sub
    Private Sub cmdBrowse1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse1.Click
        txtPath1.Text = Kalibrator.getFile("Stationen_Tage", 1)
    End Sub
    Private Sub cmdParam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdParam.Click
        Me.FormularStatus(False)
        ' Uses the path from txtPath1, filled by cmdBrowse1, not the import path, plus two check
        ' box flags.
        Kalibrator.calcCascade(txtPath1.Text, Me.chkWLSpec.Checked, Me.chkKalibOut.Checked)
        Me.FormularStatus(True)
    End Sub
    Private Sub cmdBrowseTGW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseTGW.Click
        txtPathTGW.Text = Kalibrator.getFile("Inputdaten", 1)
    End Sub
    Private Sub cmdDisAgg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDisAgg.Click
        Dim dblRW, dblHW As Double
        Me.FormularStatus(False)
        ' Double.TryParse follows the current culture, so the coordinates must use the system's
        ' number format. The scenario is passed as the visible combo box text, e.g. "kein
        ' Szenario".
        If Double.TryParse(Me.txtRW.Text, dblRW) And Double.TryParse(Me.txtHW.Text, dblHW) Then
            Disaggregator.Start(Me.txtStatName.Text, dblRW, dblHW, Me.txtPathTGW.Text, Me.cmbScenario.Text, Me.chkWeibull.Checked, Me.chkDisaggOut.Checked, "1")
        Else
            MessageBox.Show("RW und HW müssen Zahlen im Zahlenformat des Systems sein!", "Eingabefehler", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End If
        Me.FormularStatus(True)
    End Sub
    Private Sub FormularStatus(ByRef bStatus As Boolean)
        With Me.lblStatus
            If bStatus = True Then
                .ForeColor = Color.Green
                .Text = "Bereit"
            Else
                .ForeColor = Color.Red
                .Text = "Berechnung läuft..."
            End If
        End With
        ' Refresh repaints the label at once, because the following calculation runs on the same
        ' thread and would otherwise delay the repaint.
        Me.Refresh()
    End Sub
End Class

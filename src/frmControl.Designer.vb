<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmControl
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtPath = New System.Windows.Forms.TextBox
        Me.cmdImport = New System.Windows.Forms.Button
        Me.cmdBrowse = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.lblStatus = New System.Windows.Forms.Label
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label7 = New System.Windows.Forms.Label
        Me.chkDisaggOut = New System.Windows.Forms.CheckBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.chkWeibull = New System.Windows.Forms.CheckBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.cmbScenario = New System.Windows.Forms.ComboBox
        Me.lblHSName = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.cmdBrowseTGW = New System.Windows.Forms.Button
        Me.cmdDisAgg = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.txtPathTGW = New System.Windows.Forms.TextBox
        Me.txtStatName = New System.Windows.Forms.TextBox
        Me.txtHW = New System.Windows.Forms.TextBox
        Me.txtRW = New System.Windows.Forms.TextBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.chkKalibOut = New System.Windows.Forms.CheckBox
        Me.txtPath1 = New System.Windows.Forms.TextBox
        Me.cmdParam = New System.Windows.Forms.Button
        Me.cmdBrowse1 = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.chkWLSpec = New System.Windows.Forms.CheckBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtPath
        '
        Me.txtPath.Location = New System.Drawing.Point(8, 39)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(400, 20)
        Me.txtPath.TabIndex = 0
        '
        'cmdImport
        '
        Me.cmdImport.Location = New System.Drawing.Point(322, 65)
        Me.cmdImport.Name = "cmdImport"
        Me.cmdImport.Size = New System.Drawing.Size(85, 23)
        Me.cmdImport.TabIndex = 2
        Me.cmdImport.Text = "Start"
        Me.cmdImport.UseVisualStyleBackColor = True
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(231, 65)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(85, 23)
        Me.cmdBrowse.TabIndex = 3
        Me.cmdBrowse.Text = "Durchsuchen"
        Me.cmdBrowse.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(15, 23)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(145, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Pfad zur einzulesenden Datei"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(22, 277)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(40, 13)
        Me.Label11.TabIndex = 25
        Me.Label11.Text = "Status:"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Green
        Me.lblStatus.Location = New System.Drawing.Point(75, 277)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(40, 13)
        Me.lblStatus.TabIndex = 26
        Me.lblStatus.Text = "Bereit"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(21, 13)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(424, 261)
        Me.TabControl1.TabIndex = 36
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.White
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.chkDisaggOut)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.chkWeibull)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.Label15)
        Me.TabPage1.Controls.Add(Me.cmbScenario)
        Me.TabPage1.Controls.Add(Me.lblHSName)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.cmdBrowseTGW)
        Me.TabPage1.Controls.Add(Me.cmdDisAgg)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.txtPathTGW)
        Me.TabPage1.Controls.Add(Me.txtStatName)
        Me.TabPage1.Controls.Add(Me.txtHW)
        Me.TabPage1.Controls.Add(Me.txtRW)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(416, 235)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Disaggregierung"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(15, 177)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(117, 13)
        Me.Label7.TabIndex = 55
        Me.Label7.Text = "Alle Ebenen ausgeben:"
        '
        'chkDisaggOut
        '
        Me.chkDisaggOut.AutoSize = True
        Me.chkDisaggOut.Location = New System.Drawing.Point(204, 177)
        Me.chkDisaggOut.Name = "chkDisaggOut"
        Me.chkDisaggOut.Size = New System.Drawing.Size(15, 14)
        Me.chkDisaggOut.TabIndex = 54
        Me.chkDisaggOut.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(15, 199)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(188, 13)
        Me.Label4.TabIndex = 53
        Me.Label4.Text = "theoretische Verteilung für WF nutzen:"
        '
        'chkWeibull
        '
        Me.chkWeibull.AutoSize = True
        Me.chkWeibull.Location = New System.Drawing.Point(204, 198)
        Me.chkWeibull.Name = "chkWeibull"
        Me.chkWeibull.Size = New System.Drawing.Size(15, 14)
        Me.chkWeibull.TabIndex = 52
        Me.chkWeibull.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 13)
        Me.Label1.TabIndex = 51
        Me.Label1.Text = "Stationsname:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(190, 93)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(112, 13)
        Me.Label15.TabIndex = 50
        Me.Label15.Text = "Szenario Wetterlagen:"
        '
        'cmbScenario
        '
        Me.cmbScenario.AutoCompleteCustomSource.AddRange(New String() {"Historisch", "A1B", "A2", "B1"})
        Me.cmbScenario.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbScenario.FormattingEnabled = True
        Me.cmbScenario.Items.AddRange(New Object() {"kein Szenario", "Historisch", "A1B", "A2", "B1"})
        Me.cmbScenario.Location = New System.Drawing.Point(308, 90)
        Me.cmbScenario.Name = "cmbScenario"
        Me.cmbScenario.Size = New System.Drawing.Size(99, 21)
        Me.cmbScenario.TabIndex = 49
        '
        'lblHSName
        '
        Me.lblHSName.AutoSize = True
        Me.lblHSName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHSName.ForeColor = System.Drawing.SystemColors.Desktop
        Me.lblHSName.Location = New System.Drawing.Point(88, 115)
        Me.lblHSName.Name = "lblHSName"
        Me.lblHSName.Size = New System.Drawing.Size(0, 13)
        Me.lblHSName.TabIndex = 48
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(15, 96)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(137, 13)
        Me.Label10.TabIndex = 47
        Me.Label10.Text = "Zugewiesene Hauptstation:"
        '
        'cmdBrowseTGW
        '
        Me.cmdBrowseTGW.Location = New System.Drawing.Point(232, 177)
        Me.cmdBrowseTGW.Name = "cmdBrowseTGW"
        Me.cmdBrowseTGW.Size = New System.Drawing.Size(85, 23)
        Me.cmdBrowseTGW.TabIndex = 45
        Me.cmdBrowseTGW.Text = "Durchsuchen"
        Me.cmdBrowseTGW.UseVisualStyleBackColor = True
        '
        'cmdDisAgg
        '
        Me.cmdDisAgg.Location = New System.Drawing.Point(323, 177)
        Me.cmdDisAgg.Name = "cmdDisAgg"
        Me.cmdDisAgg.Size = New System.Drawing.Size(85, 23)
        Me.cmdDisAgg.TabIndex = 44
        Me.cmdDisAgg.Text = "Start"
        Me.cmdDisAgg.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(15, 134)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(80, 13)
        Me.Label8.TabIndex = 43
        Me.Label8.Text = "Zeitreihendatei:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(139, 68)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(29, 13)
        Me.Label6.TabIndex = 41
        Me.Label6.Text = "RW:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(277, 68)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 13)
        Me.Label5.TabIndex = 40
        Me.Label5.Text = "HW:"
        '
        'txtPathTGW
        '
        Me.txtPathTGW.AllowDrop = True
        Me.txtPathTGW.Location = New System.Drawing.Point(8, 150)
        Me.txtPathTGW.Name = "txtPathTGW"
        Me.txtPathTGW.Size = New System.Drawing.Size(400, 20)
        Me.txtPathTGW.TabIndex = 39
        '
        'txtStatName
        '
        Me.txtStatName.Location = New System.Drawing.Point(8, 39)
        Me.txtStatName.Name = "txtStatName"
        Me.txtStatName.Size = New System.Drawing.Size(400, 20)
        Me.txtStatName.TabIndex = 38
        Me.txtStatName.Text = "GOERLITZ (WEWA)"
        '
        'txtHW
        '
        Me.txtHW.Location = New System.Drawing.Point(307, 65)
        Me.txtHW.Name = "txtHW"
        Me.txtHW.Size = New System.Drawing.Size(100, 20)
        Me.txtHW.TabIndex = 37
        Me.txtHW.Text = "5669674"
        '
        'txtRW
        '
        Me.txtRW.Location = New System.Drawing.Point(169, 65)
        Me.txtRW.Name = "txtRW"
        Me.txtRW.Size = New System.Drawing.Size(100, 20)
        Me.txtRW.TabIndex = 36
        Me.txtRW.Text = "5496716"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.Label16)
        Me.TabPage3.Controls.Add(Me.Label9)
        Me.TabPage3.Controls.Add(Me.chkKalibOut)
        Me.TabPage3.Controls.Add(Me.txtPath1)
        Me.TabPage3.Controls.Add(Me.cmdParam)
        Me.TabPage3.Controls.Add(Me.cmdBrowse1)
        Me.TabPage3.Controls.Add(Me.Label3)
        Me.TabPage3.Controls.Add(Me.chkWLSpec)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(416, 235)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Parameterbestimmung"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(15, 86)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(165, 13)
        Me.Label16.TabIndex = 58
        Me.Label16.Text = "Parametrisierung mit Wetterlagen:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(15, 65)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(117, 13)
        Me.Label9.TabIndex = 57
        Me.Label9.Text = "Alle Ebenen ausgeben:"
        '
        'chkKalibOut
        '
        Me.chkKalibOut.AutoSize = True
        Me.chkKalibOut.Location = New System.Drawing.Point(204, 65)
        Me.chkKalibOut.Name = "chkKalibOut"
        Me.chkKalibOut.Size = New System.Drawing.Size(15, 14)
        Me.chkKalibOut.TabIndex = 56
        Me.chkKalibOut.UseVisualStyleBackColor = True
        '
        'txtPath1
        '
        Me.txtPath1.Location = New System.Drawing.Point(8, 39)
        Me.txtPath1.Name = "txtPath1"
        Me.txtPath1.Size = New System.Drawing.Size(400, 20)
        Me.txtPath1.TabIndex = 11
        '
        'cmdParam
        '
        Me.cmdParam.Location = New System.Drawing.Point(322, 65)
        Me.cmdParam.Name = "cmdParam"
        Me.cmdParam.Size = New System.Drawing.Size(85, 23)
        Me.cmdParam.TabIndex = 13
        Me.cmdParam.Text = "Start"
        Me.cmdParam.UseVisualStyleBackColor = True
        '
        'cmdBrowse1
        '
        Me.cmdBrowse1.Location = New System.Drawing.Point(231, 65)
        Me.cmdBrowse1.Name = "cmdBrowse1"
        Me.cmdBrowse1.Size = New System.Drawing.Size(85, 23)
        Me.cmdBrowse1.TabIndex = 14
        Me.cmdBrowse1.Text = "Durchsuchen"
        Me.cmdBrowse1.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 23)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(167, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Pfad zur vollständigen Tagesreihe"
        '
        'chkWLSpec
        '
        Me.chkWLSpec.AutoSize = True
        Me.chkWLSpec.Location = New System.Drawing.Point(204, 85)
        Me.chkWLSpec.Name = "chkWLSpec"
        Me.chkWLSpec.Size = New System.Drawing.Size(15, 14)
        Me.chkWLSpec.TabIndex = 16
        Me.chkWLSpec.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.txtPath)
        Me.TabPage2.Controls.Add(Me.cmdImport)
        Me.TabPage2.Controls.Add(Me.cmdBrowse)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(416, 235)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Datenpräparierung"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'frmControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(466, 296)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Label11)
        Me.Name = "frmControl"
        Me.Text = "Disaggregationsmodul - Niederschlag"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtPath As System.Windows.Forms.TextBox
    Friend WithEvents cmdImport As System.Windows.Forms.Button
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents cmbScenario As System.Windows.Forms.ComboBox
    Friend WithEvents lblHSName As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cmdBrowseTGW As System.Windows.Forms.Button
    Friend WithEvents cmdDisAgg As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtPathTGW As System.Windows.Forms.TextBox
    Friend WithEvents txtStatName As System.Windows.Forms.TextBox
    Friend WithEvents txtHW As System.Windows.Forms.TextBox
    Friend WithEvents txtRW As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents txtPath1 As System.Windows.Forms.TextBox
    Friend WithEvents cmdParam As System.Windows.Forms.Button
    Friend WithEvents cmdBrowse1 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkWLSpec As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkWeibull As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chkDisaggOut As System.Windows.Forms.CheckBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkKalibOut As System.Windows.Forms.CheckBox

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form_Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Button_POI_struct = New System.Windows.Forms.Button
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.Label_Job = New System.Windows.Forms.Label
        Me.Label_Percent = New System.Windows.Forms.Label
        Me.GroupBox_POI_struct = New System.Windows.Forms.GroupBox
        Me.CheckBox_ShowTXTfile = New System.Windows.Forms.CheckBox
        Me.CheckBox_RemovePLZOrt = New System.Windows.Forms.CheckBox
        Me.CheckBox_TelNoExtract = New System.Windows.Forms.CheckBox
        Me.CheckBox_Semicol_CR = New System.Windows.Forms.CheckBox
        Me.Button_POItxtToKML = New System.Windows.Forms.Button
        Me.Button_Cancel = New System.Windows.Forms.Button
        Me.Backgroundworker_OverlayStruct = New System.ComponentModel.BackgroundWorker
        Me.GroupBox_POI_struct.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(12, 232)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(107, 34)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "flache KML Datei strukturieren"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Button_POI_struct
        '
        Me.Button_POI_struct.Location = New System.Drawing.Point(6, 120)
        Me.Button_POI_struct.Name = "Button_POI_struct"
        Me.Button_POI_struct.Size = New System.Drawing.Size(273, 34)
        Me.Button_POI_struct.TabIndex = 0
        Me.Button_POI_struct.Text = "Overlays strukturieren"
        Me.Button_POI_struct.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Enabled = False
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 203)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(285, 23)
        Me.ProgressBar1.TabIndex = 1
        '
        'Label_Job
        '
        Me.Label_Job.AutoSize = True
        Me.Label_Job.Enabled = False
        Me.Label_Job.Location = New System.Drawing.Point(13, 187)
        Me.Label_Job.Name = "Label_Job"
        Me.Label_Job.Size = New System.Drawing.Size(70, 13)
        Me.Label_Job.TabIndex = 2
        Me.Label_Job.Text = "nichts zu tun."
        '
        'Label_Percent
        '
        Me.Label_Percent.Enabled = False
        Me.Label_Percent.Location = New System.Drawing.Point(13, 229)
        Me.Label_Percent.Name = "Label_Percent"
        Me.Label_Percent.Size = New System.Drawing.Size(284, 18)
        Me.Label_Percent.TabIndex = 2
        Me.Label_Percent.Text = "-- %"
        Me.Label_Percent.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GroupBox_POI_struct
        '
        Me.GroupBox_POI_struct.Controls.Add(Me.CheckBox_ShowTXTfile)
        Me.GroupBox_POI_struct.Controls.Add(Me.CheckBox_RemovePLZOrt)
        Me.GroupBox_POI_struct.Controls.Add(Me.CheckBox_TelNoExtract)
        Me.GroupBox_POI_struct.Controls.Add(Me.CheckBox_Semicol_CR)
        Me.GroupBox_POI_struct.Controls.Add(Me.Button_POI_struct)
        Me.GroupBox_POI_struct.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox_POI_struct.Name = "GroupBox_POI_struct"
        Me.GroupBox_POI_struct.Size = New System.Drawing.Size(285, 160)
        Me.GroupBox_POI_struct.TabIndex = 3
        Me.GroupBox_POI_struct.TabStop = False
        Me.GroupBox_POI_struct.Text = "Overlays strukturieren"
        '
        'CheckBox_ShowTXTfile
        '
        Me.CheckBox_ShowTXTfile.AutoSize = True
        Me.CheckBox_ShowTXTfile.Checked = True
        Me.CheckBox_ShowTXTfile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_ShowTXTfile.Location = New System.Drawing.Point(6, 65)
        Me.CheckBox_ShowTXTfile.Name = "CheckBox_ShowTXTfile"
        Me.CheckBox_ShowTXTfile.Size = New System.Drawing.Size(104, 17)
        Me.CheckBox_ShowTXTfile.TabIndex = 1
        Me.CheckBox_ShowTXTfile.Text = "Report anzeigen"
        Me.CheckBox_ShowTXTfile.UseVisualStyleBackColor = True
        '
        'CheckBox_RemovePLZOrt
        '
        Me.CheckBox_RemovePLZOrt.AutoSize = True
        Me.CheckBox_RemovePLZOrt.Checked = True
        Me.CheckBox_RemovePLZOrt.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_RemovePLZOrt.Location = New System.Drawing.Point(6, 42)
        Me.CheckBox_RemovePLZOrt.Name = "CheckBox_RemovePLZOrt"
        Me.CheckBox_RemovePLZOrt.Size = New System.Drawing.Size(132, 17)
        Me.CheckBox_RemovePLZOrt.TabIndex = 1
        Me.CheckBox_RemovePLZOrt.Text = "PLZ und Ort entfernen"
        Me.CheckBox_RemovePLZOrt.UseVisualStyleBackColor = True
        '
        'CheckBox_TelNoExtract
        '
        Me.CheckBox_TelNoExtract.AutoSize = True
        Me.CheckBox_TelNoExtract.Checked = True
        Me.CheckBox_TelNoExtract.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_TelNoExtract.Location = New System.Drawing.Point(6, 19)
        Me.CheckBox_TelNoExtract.Name = "CheckBox_TelNoExtract"
        Me.CheckBox_TelNoExtract.Size = New System.Drawing.Size(201, 17)
        Me.CheckBox_TelNoExtract.TabIndex = 1
        Me.CheckBox_TelNoExtract.Text = "Tel.Nr. aus Beschreibung extrahieren"
        Me.CheckBox_TelNoExtract.UseVisualStyleBackColor = True
        '
        'CheckBox_Semicol_CR
        '
        Me.CheckBox_Semicol_CR.AutoSize = True
        Me.CheckBox_Semicol_CR.Enabled = False
        Me.CheckBox_Semicol_CR.Location = New System.Drawing.Point(6, 88)
        Me.CheckBox_Semicol_CR.Name = "CheckBox_Semicol_CR"
        Me.CheckBox_Semicol_CR.Size = New System.Drawing.Size(162, 17)
        Me.CheckBox_Semicol_CR.TabIndex = 1
        Me.CheckBox_Semicol_CR.Text = """;"" in Neue Zeile umwandeln"
        Me.CheckBox_Semicol_CR.UseVisualStyleBackColor = True
        Me.CheckBox_Semicol_CR.Visible = False
        '
        'Button_POItxtToKML
        '
        Me.Button_POItxtToKML.Enabled = False
        Me.Button_POItxtToKML.Location = New System.Drawing.Point(125, 172)
        Me.Button_POItxtToKML.Name = "Button_POItxtToKML"
        Me.Button_POItxtToKML.Size = New System.Drawing.Size(124, 34)
        Me.Button_POItxtToKML.TabIndex = 0
        Me.Button_POItxtToKML.Text = "KML Datei m. eigenen POIs erstellen"
        Me.Button_POItxtToKML.UseVisualStyleBackColor = True
        Me.Button_POItxtToKML.Visible = False
        '
        'Button_Cancel
        '
        Me.Button_Cancel.Location = New System.Drawing.Point(203, 250)
        Me.Button_Cancel.Name = "Button_Cancel"
        Me.Button_Cancel.Size = New System.Drawing.Size(94, 22)
        Me.Button_Cancel.TabIndex = 0
        Me.Button_Cancel.Text = "Abbruch"
        Me.Button_Cancel.UseVisualStyleBackColor = True
        '
        'Backgroundworker_OverlayStruct
        '
        '
        'Form_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(309, 281)
        Me.Controls.Add(Me.Button_POItxtToKML)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GroupBox_POI_struct)
        Me.Controls.Add(Me.Button_Cancel)
        Me.Controls.Add(Me.Label_Percent)
        Me.Controls.Add(Me.Label_Job)
        Me.Controls.Add(Me.ProgressBar1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form_Main"
        Me.Text = "KML-Overlay Tool (Becker Z-Navis)"
        Me.GroupBox_POI_struct.ResumeLayout(False)
        Me.GroupBox_POI_struct.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button_POI_struct As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_Job As System.Windows.Forms.Label
    Friend WithEvents Label_Percent As System.Windows.Forms.Label
    Friend WithEvents GroupBox_POI_struct As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox_Semicol_CR As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_TelNoExtract As System.Windows.Forms.CheckBox
    Friend WithEvents Button_POItxtToKML As System.Windows.Forms.Button
    Friend WithEvents Button_Cancel As System.Windows.Forms.Button
    Friend WithEvents Backgroundworker_OverlayStruct As System.ComponentModel.BackgroundWorker
    Friend WithEvents CheckBox_RemovePLZOrt As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox_ShowTXTfile As System.Windows.Forms.CheckBox

End Class

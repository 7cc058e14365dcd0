<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLoader
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnTestML = New OpenNETCF.Windows.Forms.Button2()
        Me.btnProdML = New OpenNETCF.Windows.Forms.Button2()
        Me.pbStatus = New OpenNETCF.Windows.Forms.ProgressBar2()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblInf = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnTestML
        '
        Me.btnTestML.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.btnTestML.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnTestML.Location = New System.Drawing.Point(12, 216)
        Me.btnTestML.Name = "btnTestML"
        Me.btnTestML.Size = New System.Drawing.Size(87, 35)
        Me.btnTestML.TabIndex = 0
        Me.btnTestML.Text = "Testsystem"
        Me.btnTestML.Visible = False
        '
        'btnProdML
        '
        Me.btnProdML.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.btnProdML.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnProdML.Location = New System.Drawing.Point(140, 216)
        Me.btnProdML.Name = "btnProdML"
        Me.btnProdML.Size = New System.Drawing.Size(87, 35)
        Me.btnProdML.TabIndex = 1
        Me.btnProdML.Text = "Echtsystem"
        Me.btnProdML.Visible = False
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.SystemColors.Control
        Me.pbStatus.BarColor = System.Drawing.SystemColors.Highlight
        Me.pbStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.pbStatus.Location = New System.Drawing.Point(12, 99)
        Me.pbStatus.Maximum = 100
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.ShowValueText = True
        Me.pbStatus.Size = New System.Drawing.Size(215, 16)
        Me.pbStatus.Step = 0
        Me.pbStatus.TabIndex = 2
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 128)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(215, 67)
        '
        'lblInf
        '
        Me.lblInf.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblInf.Location = New System.Drawing.Point(12, 76)
        Me.lblInf.Name = "lblInf"
        Me.lblInf.Size = New System.Drawing.Size(100, 20)
        Me.lblInf.Text = "Status:"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.LightSkyBlue
        Me.Panel1.Controls.Add(Me.lblInfo)
        Me.Panel1.Location = New System.Drawing.Point(3, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(234, 70)
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(2, 6)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(215, 63)
        Me.lblInfo.Text = "© 2010 Example Devices Ltd." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "DK Loader Version 2.4" & _
            ""
        '
        'frmLoader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblInf)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.btnProdML)
        Me.Controls.Add(Me.btnTestML)
        Me.MinimizeBox = False
        Me.Name = "frmLoader"
        Me.Text = "DKLoader"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnTestML As OpenNETCF.Windows.Forms.Button2
    Friend WithEvents btnProdML As OpenNETCF.Windows.Forms.Button2
    Friend WithEvents pbStatus As OpenNETCF.Windows.Forms.ProgressBar2
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblInf As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblInfo As System.Windows.Forms.Label

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGerenciadorSMS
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmGerenciadorSMS))
        Me.PainelDispositivos = New System.Windows.Forms.FlowLayoutPanel()
        Me.TimerNovosDispositivos = New System.Windows.Forms.Timer(Me.components)
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.LstProcessamentos = New System.Windows.Forms.ListBox()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PainelDispositivos
        '
        Me.PainelDispositivos.Dock = System.Windows.Forms.DockStyle.Top
        Me.PainelDispositivos.Location = New System.Drawing.Point(0, 0)
        Me.PainelDispositivos.Name = "PainelDispositivos"
        Me.PainelDispositivos.Size = New System.Drawing.Size(717, 271)
        Me.PainelDispositivos.TabIndex = 2
        '
        'TimerNovosDispositivos
        '
        Me.TimerNovosDispositivos.Enabled = True
        Me.TimerNovosDispositivos.Interval = 60000
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AllowDrop = True
        Me.TableLayoutPanel1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.LstProcessamentos, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 271)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 64.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(717, 203)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'LstProcessamentos
        '
        Me.LstProcessamentos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LstProcessamentos.FormattingEnabled = True
        Me.LstProcessamentos.Location = New System.Drawing.Point(3, 3)
        Me.LstProcessamentos.Name = "LstProcessamentos"
        Me.LstProcessamentos.Size = New System.Drawing.Size(711, 197)
        Me.LstProcessamentos.TabIndex = 10
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "SolreTra"
        Me.NotifyIcon1.Visible = True
        '
        'FrmGerenciadorSMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(717, 474)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.PainelDispositivos)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmGerenciadorSMS"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SolreTra"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PainelDispositivos As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents TimerNovosDispositivos As System.Windows.Forms.Timer
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LstProcessamentos As System.Windows.Forms.ListBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
End Class

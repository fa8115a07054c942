<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnStartSvc = New System.Windows.Forms.Button()
        Me.btnStopSvc = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtSvcStatus = New System.Windows.Forms.TextBox()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EstadoDelServicioToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EstadoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IniciarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DetenerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerLogToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnviarACDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ActualizarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SalirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtManagedServiceName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnStartSvc
        '
        Me.btnStartSvc.Location = New System.Drawing.Point(255, 7)
        Me.btnStartSvc.Name = "btnStartSvc"
        Me.btnStartSvc.Size = New System.Drawing.Size(107, 26)
        Me.btnStartSvc.TabIndex = 0
        Me.btnStartSvc.Text = "Iniciar servicio"
        Me.btnStartSvc.UseVisualStyleBackColor = True
        '
        'btnStopSvc
        '
        Me.btnStopSvc.Location = New System.Drawing.Point(255, 35)
        Me.btnStopSvc.Name = "btnStopSvc"
        Me.btnStopSvc.Size = New System.Drawing.Size(107, 26)
        Me.btnStopSvc.TabIndex = 1
        Me.btnStopSvc.Text = "Detener servicio"
        Me.btnStopSvc.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Estado del servicio"
        '
        'txtSvcStatus
        '
        Me.txtSvcStatus.Location = New System.Drawing.Point(116, 39)
        Me.txtSvcStatus.Name = "txtSvcStatus"
        Me.txtSvcStatus.ReadOnly = True
        Me.txtSvcStatus.Size = New System.Drawing.Size(133, 20)
        Me.txtSvcStatus.TabIndex = 3
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "ZenmeRix"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EstadoDelServicioToolStripMenuItem, Me.VerLogToolStripMenuItem, Me.ActualizarToolStripMenuItem, Me.SalirToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(198, 92)
        '
        'EstadoDelServicioToolStripMenuItem
        '
        Me.EstadoDelServicioToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EstadoToolStripMenuItem, Me.IniciarToolStripMenuItem, Me.DetenerToolStripMenuItem})
        Me.EstadoDelServicioToolStripMenuItem.Name = "EstadoDelServicioToolStripMenuItem"
        Me.EstadoDelServicioToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.EstadoDelServicioToolStripMenuItem.Text = "Servicio"
        '
        'EstadoToolStripMenuItem
        '
        Me.EstadoToolStripMenuItem.Name = "EstadoToolStripMenuItem"
        Me.EstadoToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.EstadoToolStripMenuItem.Text = "Estado:"
        '
        'IniciarToolStripMenuItem
        '
        Me.IniciarToolStripMenuItem.Name = "IniciarToolStripMenuItem"
        Me.IniciarToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.IniciarToolStripMenuItem.Text = "Iniciar "
        '
        'DetenerToolStripMenuItem
        '
        Me.DetenerToolStripMenuItem.Name = "DetenerToolStripMenuItem"
        Me.DetenerToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.DetenerToolStripMenuItem.Text = "Detener"
        '
        'VerLogToolStripMenuItem
        '
        Me.VerLogToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VerToolStripMenuItem, Me.EnviarACDToolStripMenuItem})
        Me.VerLogToolStripMenuItem.Name = "VerLogToolStripMenuItem"
        Me.VerLogToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.VerLogToolStripMenuItem.Text = "Registro de actividades"
        '
        'VerToolStripMenuItem
        '
        Me.VerToolStripMenuItem.Name = "VerToolStripMenuItem"
        Me.VerToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.VerToolStripMenuItem.Text = "Ver"
        '
        'EnviarACDToolStripMenuItem
        '
        Me.EnviarACDToolStripMenuItem.Name = "EnviarACDToolStripMenuItem"
        Me.EnviarACDToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.EnviarACDToolStripMenuItem.Text = "Enviar a CD"
        '
        'ActualizarToolStripMenuItem
        '
        Me.ActualizarToolStripMenuItem.Name = "ActualizarToolStripMenuItem"
        Me.ActualizarToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.ActualizarToolStripMenuItem.Text = "Actualizar"
        '
        'SalirToolStripMenuItem
        '
        Me.SalirToolStripMenuItem.Name = "SalirToolStripMenuItem"
        Me.SalirToolStripMenuItem.Size = New System.Drawing.Size(197, 22)
        Me.SalirToolStripMenuItem.Text = "Salir"
        '
        'txtManagedServiceName
        '
        Me.txtManagedServiceName.Location = New System.Drawing.Point(116, 11)
        Me.txtManagedServiceName.Name = "txtManagedServiceName"
        Me.txtManagedServiceName.ReadOnly = True
        Me.txtManagedServiceName.Size = New System.Drawing.Size(133, 20)
        Me.txtManagedServiceName.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 14)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Nombre del servicio"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(368, 68)
        Me.Controls.Add(Me.txtManagedServiceName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtSvcStatus)
        Me.Controls.Add(Me.btnStartSvc)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnStopSvc)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ZenmeRix"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnStartSvc As System.Windows.Forms.Button
    Friend WithEvents btnStopSvc As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtSvcStatus As System.Windows.Forms.TextBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EstadoDelServicioToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EstadoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IniciarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DetenerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VerLogToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnviarACDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtManagedServiceName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SalirToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ActualizarToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class

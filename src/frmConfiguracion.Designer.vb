<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmConfiguracion
    Inherits System.Windows.Forms.Form
    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblTitulo = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ProbarTextBox1 = New System.Windows.Forms.TextBox()
        Me.TESTButton1 = New System.Windows.Forms.Button()
        Me.lblEstadoServidor = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblAyudaActivar = New System.Windows.Forms.Label()
        Me.lblUsuarioErp = New System.Windows.Forms.Label()
        Me.cbxUsuarioErp = New System.Windows.Forms.ComboBox()
        Me.lblClaveErp = New System.Windows.Forms.Label()
        Me.txtClaveErp = New System.Windows.Forms.TextBox()
        Me.AceptButton1 = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(31, Byte), Integer), CType(CType(58, Byte), Integer), CType(CType(95, Byte), Integer))
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.lblTitulo)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(444, 80)
        Me.Panel1.TabIndex = 0
        '
        'lblTitulo
        '
        Me.lblTitulo.AutoSize = True
        Me.lblTitulo.Font = New System.Drawing.Font("Segoe UI Semibold", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitulo.ForeColor = System.Drawing.Color.White
        Me.lblTitulo.Location = New System.Drawing.Point(16, 10)
        Me.lblTitulo.Name = "lblTitulo"
        Me.lblTitulo.TabIndex = 0
        Me.lblTitulo.Text = "Configuración inicial"
        '
        'Label3
        '
        Me.Label3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(242, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(18, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(410, 36)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Indique el servidor de la base de datos. Si es la primera vez en esta PC, active " &
    "el puesto con su usuario del sistema."
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ProbarTextBox1)
        Me.GroupBox1.Controls.Add(Me.TESTButton1)
        Me.GroupBox1.Controls.Add(Me.lblEstadoServidor)
        Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 94)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(412, 94)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "1. Servidor de la base de datos"
        '
        'ProbarTextBox1
        '
        Me.ProbarTextBox1.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.ProbarTextBox1.Location = New System.Drawing.Point(14, 26)
        Me.ProbarTextBox1.Name = "ProbarTextBox1"
        Me.ProbarTextBox1.Size = New System.Drawing.Size(290, 25)
        Me.ProbarTextBox1.TabIndex = 0
        '
        'TESTButton1
        '
        Me.TESTButton1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.TESTButton1.Location = New System.Drawing.Point(312, 25)
        Me.TESTButton1.Name = "TESTButton1"
        Me.TESTButton1.Size = New System.Drawing.Size(86, 27)
        Me.TESTButton1.TabIndex = 1
        Me.TESTButton1.Text = "Probar"
        Me.TESTButton1.UseVisualStyleBackColor = True
        '
        'lblEstadoServidor
        '
        Me.lblEstadoServidor.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblEstadoServidor.ForeColor = System.Drawing.Color.DimGray
        Me.lblEstadoServidor.Location = New System.Drawing.Point(14, 58)
        Me.lblEstadoServidor.Name = "lblEstadoServidor"
        Me.lblEstadoServidor.Size = New System.Drawing.Size(384, 30)
        Me.lblEstadoServidor.TabIndex = 2
        Me.lblEstadoServidor.Text = "Escriba la IP del servidor y presione Probar."
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblAyudaActivar)
        Me.GroupBox2.Controls.Add(Me.lblUsuarioErp)
        Me.GroupBox2.Controls.Add(Me.cbxUsuarioErp)
        Me.GroupBox2.Controls.Add(Me.lblClaveErp)
        Me.GroupBox2.Controls.Add(Me.txtClaveErp)
        Me.GroupBox2.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        Me.GroupBox2.Location = New System.Drawing.Point(16, 198)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(412, 134)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "2. Activar este puesto"
        '
        'lblAyudaActivar
        '
        Me.lblAyudaActivar.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblAyudaActivar.ForeColor = System.Drawing.Color.DimGray
        Me.lblAyudaActivar.Location = New System.Drawing.Point(14, 22)
        Me.lblAyudaActivar.Name = "lblAyudaActivar"
        Me.lblAyudaActivar.Size = New System.Drawing.Size(384, 36)
        Me.lblAyudaActivar.TabIndex = 0
        Me.lblAyudaActivar.Text = "Sólo se pide la primera vez en esta PC. Elija su usuario de la lista (el mismo qu" &
    "e elige al ingresar) y escriba su contraseña."
        '
        'lblUsuarioErp
        '
        Me.lblUsuarioErp.AutoSize = True
        Me.lblUsuarioErp.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblUsuarioErp.Location = New System.Drawing.Point(14, 66)
        Me.lblUsuarioErp.Name = "lblUsuarioErp"
        Me.lblUsuarioErp.TabIndex = 1
        Me.lblUsuarioErp.Text = "Usuario"
        '
        'lblClaveErp
        '
        Me.lblClaveErp.AutoSize = True
        Me.lblClaveErp.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.lblClaveErp.Location = New System.Drawing.Point(14, 98)
        Me.lblClaveErp.Name = "lblClaveErp"
        Me.lblClaveErp.TabIndex = 3
        Me.lblClaveErp.Text = "Contraseña"
        '
        'cbxUsuarioErp
        '
        Me.cbxUsuarioErp.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.cbxUsuarioErp.Location = New System.Drawing.Point(104, 63)
        Me.cbxUsuarioErp.Name = "cbxUsuarioErp"
        Me.cbxUsuarioErp.Size = New System.Drawing.Size(294, 25)
        Me.cbxUsuarioErp.TabIndex = 2
        Me.cbxUsuarioErp.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cbxUsuarioErp.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cbxUsuarioErp.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cbxUsuarioErp.FormattingEnabled = True
        Me.cbxUsuarioErp.MaxDropDownItems = 15
        '
        'txtClaveErp
        '
        Me.txtClaveErp.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        Me.txtClaveErp.Location = New System.Drawing.Point(104, 95)
        Me.txtClaveErp.Name = "txtClaveErp"
        Me.txtClaveErp.Size = New System.Drawing.Size(294, 25)
        Me.txtClaveErp.TabIndex = 4
        Me.txtClaveErp.UseSystemPasswordChar = True
        '
        'AceptButton1
        '
        Me.AceptButton1.Enabled = False
        Me.AceptButton1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.AceptButton1.Location = New System.Drawing.Point(242, 344)
        Me.AceptButton1.Name = "AceptButton1"
        Me.AceptButton1.Size = New System.Drawing.Size(90, 30)
        Me.AceptButton1.TabIndex = 3
        Me.AceptButton1.Text = "Aceptar"
        Me.AceptButton1.UseVisualStyleBackColor = True
        '
        'btnCancelar
        '
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.btnCancelar.Location = New System.Drawing.Point(338, 344)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(90, 30)
        Me.btnCancelar.TabIndex = 4
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'FrmConfiguracion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.White
        Me.CancelButton = Me.btnCancelar
        Me.ClientSize = New System.Drawing.Size(444, 388)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.AceptButton1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Panel1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmConfiguracion"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuración de la Base de Datos"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblTitulo As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents ProbarTextBox1 As TextBox
    Friend WithEvents TESTButton1 As Button
    Friend WithEvents lblEstadoServidor As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents lblAyudaActivar As Label
    Friend WithEvents lblUsuarioErp As Label
    Friend WithEvents cbxUsuarioErp As ComboBox
    Friend WithEvents lblClaveErp As Label
    Friend WithEvents txtClaveErp As TextBox
    Friend WithEvents AceptButton1 As Button
    Friend WithEvents btnCancelar As Button
End Class

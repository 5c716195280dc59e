<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
		Me.temporizador = New System.Windows.Forms.Timer(Me.components)
		Me.lblestado = New System.Windows.Forms.Label()
		Me.progreso = New System.Windows.Forms.ProgressBar()
		Me.SuspendLayout()
		'
		'temporizador
		'
		Me.temporizador.Interval = 30000
		'
		'lblestado
		'
		Me.lblestado.AutoSize = True
		Me.lblestado.Location = New System.Drawing.Point(12, 52)
		Me.lblestado.Name = "lblestado"
		Me.lblestado.Size = New System.Drawing.Size(39, 13)
		Me.lblestado.TabIndex = 2
		Me.lblestado.Text = "Label1"
		'
		'progreso
		'
		Me.progreso.Location = New System.Drawing.Point(12, 12)
		Me.progreso.Name = "progreso"
		Me.progreso.Size = New System.Drawing.Size(802, 25)
		Me.progreso.TabIndex = 3
		'
		'Form1
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.AutoSize = True
		Me.ClientSize = New System.Drawing.Size(826, 79)
		Me.Controls.Add(Me.lblestado)
		Me.Controls.Add(Me.progreso)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "Form1"
		Me.Text = "Firma de ficheros XML"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

    Friend WithEvents temporizador As System.Windows.Forms.Timer
    Friend WithEvents lblestado As System.Windows.Forms.Label
    Friend WithEvents progreso As System.Windows.Forms.ProgressBar
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgreso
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
		Me.lblprogreso = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'lblprogreso
		'
		Me.lblprogreso.AutoSize = True
		Me.lblprogreso.Location = New System.Drawing.Point(12, 20)
		Me.lblprogreso.Name = "lblprogreso"
		Me.lblprogreso.Size = New System.Drawing.Size(39, 13)
		Me.lblprogreso.TabIndex = 0
		Me.lblprogreso.Text = ""
		'
		'frmProgreso
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(500, 52)
		Me.Controls.Add(Me.lblprogreso)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmProgreso"
		Me.Text = "ZIP FTP"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

    Friend WithEvents lblprogreso As System.Windows.Forms.Label
End Class

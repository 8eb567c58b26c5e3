<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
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
    Me.progressBarDownload = New System.Windows.Forms.ProgressBar()
    Me.labelStatus = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'progressBarDownload
    '
    Me.progressBarDownload.Location = New System.Drawing.Point(91, 127)
    Me.progressBarDownload.Name = "progressBarDownload"
    Me.progressBarDownload.Size = New System.Drawing.Size(594, 23)
    Me.progressBarDownload.TabIndex = 0
    '
    'labelStatus
    '
    Me.labelStatus.AutoSize = True
    Me.labelStatus.Location = New System.Drawing.Point(91, 72)
    Me.labelStatus.Name = "labelStatus"
    Me.labelStatus.Size = New System.Drawing.Size(39, 13)
    Me.labelStatus.TabIndex = 1
    Me.labelStatus.Text = "Label1"
    '
    'Form1
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(800, 450)
    Me.Controls.Add(Me.labelStatus)
    Me.Controls.Add(Me.progressBarDownload)
    Me.Name = "Form1"
    Me.Text = "Form1"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents progressBarDownload As ProgressBar
  Friend WithEvents labelStatus As Label
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportData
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
        Me.TordatraListView1 = New TORDATRA.Windows.Forms.TORDATRAListView()
        Me.SuspendLayout()
        '
        'TordatraListView1
        '
        Me.TordatraListView1.Activation = System.Windows.Forms.ItemActivation.OneClick
        Me.TordatraListView1.AllowColumnResize = True
        Me.TordatraListView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TordatraListView1.Editable = False
        Me.TordatraListView1.FullRowSelect = True
        Me.TordatraListView1.GridLines = True
        Me.TordatraListView1.HideSelection = False
        Me.TordatraListView1.ItemKeyColumnName = ""
        Me.TordatraListView1.Location = New System.Drawing.Point(0, 0)
        Me.TordatraListView1.MultiSelect = False
        Me.TordatraListView1.Name = "TordatraListView1"
        Me.TordatraListView1.ShowDefaultEditIcons = False
        Me.TordatraListView1.Size = New System.Drawing.Size(517, 260)
        Me.TordatraListView1.TabIndex = 0
        Me.TordatraListView1.UseCompatibleStateImageBehavior = False
        Me.TordatraListView1.View = System.Windows.Forms.View.Details
        '
        'ExportData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(517, 260)
        Me.Controls.Add(Me.TordatraListView1)
        Me.Name = "ExportData"
        Me.Text = "ExportData"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TordatraListView1 As TORDATRA.Windows.Forms.TORDATRAListView
End Class

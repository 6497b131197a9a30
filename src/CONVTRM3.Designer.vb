<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CONVTRM3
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CONVTRM3))
        Me.SelIdioma = New System.Windows.Forms.ListBox
        Me.SimaList = New System.Windows.Forms.ListBox
        Me.Text1 = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'SelIdioma
        '
        Me.SelIdioma.FormattingEnabled = True
        Me.SelIdioma.Location = New System.Drawing.Point(162, 134)
        Me.SelIdioma.Name = "SelIdioma"
        Me.SelIdioma.Size = New System.Drawing.Size(120, 17)
        Me.SelIdioma.TabIndex = 0
        '
        'SimaList
        '
        Me.SimaList.FormattingEnabled = True
        Me.SimaList.Location = New System.Drawing.Point(22, 7)
        Me.SimaList.Name = "SimaList"
        Me.SimaList.Size = New System.Drawing.Size(400, 238)
        Me.SimaList.TabIndex = 1
        '
        'Text1
        '
        Me.Text1.Location = New System.Drawing.Point(22, 251)
        Me.Text1.Name = "Text1"
        Me.Text1.Size = New System.Drawing.Size(400, 20)
        Me.Text1.TabIndex = 2
        '
        'CONVTRM3
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(442, 284)
        Me.Controls.Add(Me.Text1)
        Me.Controls.Add(Me.SimaList)
        Me.Controls.Add(Me.SelIdioma)
        Me.Font = New System.Drawing.Font("Lucida Console", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.Name = "CONVTRM3"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SelIdioma As System.Windows.Forms.ListBox
    Friend WithEvents SimaList As System.Windows.Forms.ListBox
    Friend WithEvents Text1 As System.Windows.Forms.TextBox
End Class

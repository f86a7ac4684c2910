<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TestGUI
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TestGUI))
        Me.lbTestGuiDesc = New System.Windows.Forms.Label()
        Me.tbTestGuiCom = New System.Windows.Forms.TextBox()
        Me.lbTestGuiCom = New System.Windows.Forms.Label()
        Me.btTestGuiStart = New System.Windows.Forms.Button()
        Me.lbTestGuiStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbTestGuiDesc
        '
        Me.lbTestGuiDesc.AutoSize = True
        Me.lbTestGuiDesc.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbTestGuiDesc.Location = New System.Drawing.Point(10, 9)
        Me.lbTestGuiDesc.Name = "lbTestGuiDesc"
        Me.lbTestGuiDesc.Size = New System.Drawing.Size(420, 16)
        Me.lbTestGuiDesc.TabIndex = 0
        Me.lbTestGuiDesc.Text = "Para configurar el COM digite el número del puerto que quiere probar:"
        '
        'tbTestGuiCom
        '
        Me.tbTestGuiCom.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbTestGuiCom.Location = New System.Drawing.Point(105, 31)
        Me.tbTestGuiCom.Name = "tbTestGuiCom"
        Me.tbTestGuiCom.Size = New System.Drawing.Size(64, 22)
        Me.tbTestGuiCom.TabIndex = 1
        Me.tbTestGuiCom.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lbTestGuiCom
        '
        Me.lbTestGuiCom.AutoSize = True
        Me.lbTestGuiCom.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbTestGuiCom.Location = New System.Drawing.Point(10, 34)
        Me.lbTestGuiCom.Name = "lbTestGuiCom"
        Me.lbTestGuiCom.Size = New System.Drawing.Size(89, 16)
        Me.lbTestGuiCom.TabIndex = 2
        Me.lbTestGuiCom.Text = "Puerto serial: "
        '
        'btTestGuiStart
        '
        Me.btTestGuiStart.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btTestGuiStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btTestGuiStart.Location = New System.Drawing.Point(297, 147)
        Me.btTestGuiStart.Name = "btTestGuiStart"
        Me.btTestGuiStart.Size = New System.Drawing.Size(162, 30)
        Me.btTestGuiStart.TabIndex = 3
        Me.btTestGuiStart.Text = "Probar el Puerto Serial"
        Me.btTestGuiStart.UseVisualStyleBackColor = True
        '
        'lbTestGuiStatus
        '
        Me.lbTestGuiStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbTestGuiStatus.Location = New System.Drawing.Point(10, 70)
        Me.lbTestGuiStatus.Name = "lbTestGuiStatus"
        Me.lbTestGuiStatus.Size = New System.Drawing.Size(437, 65)
        Me.lbTestGuiStatus.TabIndex = 4
        '
        'TestGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(461, 180)
        Me.Controls.Add(Me.lbTestGuiStatus)
        Me.Controls.Add(Me.btTestGuiStart)
        Me.Controls.Add(Me.lbTestGuiCom)
        Me.Controls.Add(Me.tbTestGuiCom)
        Me.Controls.Add(Me.lbTestGuiDesc)
        Me.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TestGUI"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Prueba de Puerto Serial"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbTestGuiDesc As System.Windows.Forms.Label
    Friend WithEvents tbTestGuiCom As System.Windows.Forms.TextBox
    Friend WithEvents lbTestGuiCom As System.Windows.Forms.Label
    Friend WithEvents btTestGuiStart As System.Windows.Forms.Button
    Friend WithEvents lbTestGuiStatus As System.Windows.Forms.Label

End Class

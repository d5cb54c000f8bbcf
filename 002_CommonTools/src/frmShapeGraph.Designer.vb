<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmShapeGraph
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuperChart1 = New CommonTools.SuperChart
        Me.SuspendLayout()
        '
        'SuperChart1
        '
        Me.SuperChart1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SuperChart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SuperChart1.Location = New System.Drawing.Point(0, 0)
        Me.SuperChart1.Name = "SuperChart1"
        Me.SuperChart1.Size = New System.Drawing.Size(542, 353)
        Me.SuperChart1.TabIndex = 0
        '
        'frmShapeGraph
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(542, 353)
        Me.Controls.Add(Me.SuperChart1)
        Me.Name = "frmShapeGraph"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SuperChart1 As CommonTools.SuperChart
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDummy
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents AxLEAD1 As AxLEADLib.AxLEAD

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmDummy))
        Me.AxLEAD1 = New AxLEADLib.AxLEAD
        CType(Me.AxLEAD1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxLEAD1
        '
        Me.AxLEAD1.Location = New System.Drawing.Point(42, 27)
        Me.AxLEAD1.Name = "AxLEAD1"
        Me.AxLEAD1.OcxState = CType(resources.GetObject("AxLEAD1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxLEAD1.Size = New System.Drawing.Size(67, 50)
        Me.AxLEAD1.TabIndex = 0
        '
        'frmDummy
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(148, 108)
        Me.Controls.Add(Me.AxLEAD1)
        Me.Name = "frmDummy"
        Me.Text = "frmDummy"
        CType(Me.AxLEAD1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class

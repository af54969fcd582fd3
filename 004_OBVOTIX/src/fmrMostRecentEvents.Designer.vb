<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmrMostRecentEvents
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmrMostRecentEvents))
        Me.grd = New System.Windows.Forms.DataGridView()
        Me.MREVN = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DT = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnContinueInstall = New System.Windows.Forms.Button()
        CType(Me.grd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grd
        '
        Me.grd.AllowUserToAddRows = False
        Me.grd.AllowUserToDeleteRows = False
        Me.grd.AllowUserToResizeColumns = False
        Me.grd.AllowUserToResizeRows = False
        Me.grd.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        Me.grd.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grd.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.MREVN, Me.DT})
        Me.grd.Location = New System.Drawing.Point(12, 12)
        Me.grd.Name = "grd"
        Me.grd.ReadOnly = True
        Me.grd.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grd.ShowCellErrors = False
        Me.grd.ShowCellToolTips = False
        Me.grd.ShowEditingIcon = False
        Me.grd.ShowRowErrors = False
        Me.grd.Size = New System.Drawing.Size(563, 491)
        Me.grd.TabIndex = 0
        '
        'MREVN
        '
        Me.MREVN.HeaderText = "Most Recent Events"
        Me.MREVN.Name = "MREVN"
        Me.MREVN.ReadOnly = True
        Me.MREVN.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.MREVN.Width = 118
        '
        'DT
        '
        Me.DT.HeaderText = "Date"
        Me.DT.Name = "DT"
        Me.DT.ReadOnly = True
        Me.DT.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DT.Width = 55
        '
        'btnContinueInstall
        '
        Me.btnContinueInstall.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnContinueInstall.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnContinueInstall.Location = New System.Drawing.Point(12, 509)
        Me.btnContinueInstall.Name = "btnContinueInstall"
        Me.btnContinueInstall.Size = New System.Drawing.Size(563, 22)
        Me.btnContinueInstall.TabIndex = 3
        Me.btnContinueInstall.Text = "Close"
        Me.btnContinueInstall.UseVisualStyleBackColor = True
        '
        'fmrMostRecentEvents
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 543)
        Me.Controls.Add(Me.btnContinueInstall)
        Me.Controls.Add(Me.grd)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmrMostRecentEvents"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Contoso Partners - Most Recent Events"
        Me.TopMost = True
        CType(Me.grd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grd As DataGridView
    Friend WithEvents MREVN As DataGridViewTextBoxColumn
    Friend WithEvents DT As DataGridViewTextBoxColumn
    Friend WithEvents btnContinueInstall As Button
End Class

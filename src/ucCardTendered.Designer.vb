<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucCardTendered
    Inherits IBSPI.ucTenderedGetAuthorisation

    'NOTE: The following procedure is required by the component designer
    'It can be modified using the component designer.  Do not modify it
    'using the code editor.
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

    'Required by the component designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the component designer
    'It can be modified using the component designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblAmount = New System.Windows.Forms.Label()
        Me.txtTenderedAmount = New J2.NumericTextBox()
        Me.lblCashback = New System.Windows.Forms.Label()
        Me.txtCashback = New J2.NumericTextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(3, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(100, 100)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabStop = False
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(110, 3)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(200, 23)
        '
        'lblAmount
        '
        Me.lblAmount.Location = New System.Drawing.Point(110, 35)
        Me.lblAmount.Name = "lblAmount"
        Me.lblAmount.Size = New System.Drawing.Size(80, 23)
        Me.lblAmount.Text = "Amount"
        '
        'txtTenderedAmount
        '
        Me.txtTenderedAmount.Location = New System.Drawing.Point(190, 32)
        Me.txtTenderedAmount.Name = "txtTenderedAmount"
        Me.txtTenderedAmount.Size = New System.Drawing.Size(100, 23)
        Me.txtTenderedAmount.TabIndex = 0
        Me.txtTenderedAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lblCashback
        '
        Me.lblCashback.Location = New System.Drawing.Point(110, 65)
        Me.lblCashback.Name = "lblCashback"
        Me.lblCashback.Size = New System.Drawing.Size(80, 23)
        Me.lblCashback.Text = "Cashback"
        '
        'txtCashback
        '
        Me.txtCashback.Location = New System.Drawing.Point(190, 62)
        Me.txtCashback.Name = "txtCashback"
        Me.txtCashback.Size = New System.Drawing.Size(100, 23)
        Me.txtCashback.TabIndex = 1
        Me.txtCashback.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ucCardTendered
        '
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblAmount)
        Me.Controls.Add(Me.txtTenderedAmount)
        Me.Controls.Add(Me.lblCashback)
        Me.Controls.Add(Me.txtCashback)
        Me.Name = "ucCardTendered"
        Me.Size = New System.Drawing.Size(320, 180)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblAmount As System.Windows.Forms.Label
    Friend WithEvents txtTenderedAmount As J2.NumericTextBox
    Friend WithEvents lblCashback As System.Windows.Forms.Label
    Friend WithEvents txtCashback As J2.NumericTextBox

End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.txtComport = New System.Windows.Forms.TextBox()
        Me.txtBaudrate = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'txtComport
        '
        Me.txtComport.Location = New System.Drawing.Point(75, 0)
        Me.txtComport.Name = "txtComport"
        Me.txtComport.Size = New System.Drawing.Size(72, 21)
        Me.txtComport.TabIndex = 0
        Me.txtComport.Text = "Com1"
        '
        'txtBaudrate
        '
        Me.txtBaudrate.Location = New System.Drawing.Point(75, 27)
        Me.txtBaudrate.Name = "txtBaudrate"
        Me.txtBaudrate.Size = New System.Drawing.Size(72, 21)
        Me.txtBaudrate.TabIndex = 1
        Me.txtBaudrate.Text = "9600"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(69, 20)
        Me.Label1.Text = "Port:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(3, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 20)
        Me.Label2.Text = "Baudrate:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(5, 76)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(64, 16)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Connect"
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(75, 76)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(64, 16)
        Me.Button2.TabIndex = 5
        Me.Button2.Text = "Read"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(145, 76)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(78, 16)
        Me.Button3.TabIndex = 6
        Me.Button3.Text = "Disconnect"
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(0, 102)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.Size = New System.Drawing.Size(240, 152)
        Me.txtLog.TabIndex = 7
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MenuItem2)
        Me.MenuItem1.Text = "File"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "Exit"
        '
        'RadioButton1
        '
        Me.RadioButton1.Location = New System.Drawing.Point(134, 54)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(68, 20)
        Me.RadioButton1.TabIndex = 8
        Me.RadioButton1.Text = "Binary"
        '
        'RadioButton2
        '
        Me.RadioButton2.Location = New System.Drawing.Point(75, 54)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(54, 20)
        Me.RadioButton2.TabIndex = 9
        Me.RadioButton2.Text = "Ascii"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(0, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 20)
        Me.Label3.Text = "Protocol"
        '
        'CheckBox1
        '
        Me.CheckBox1.Location = New System.Drawing.Point(153, 28)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(70, 20)
        Me.CheckBox1.TabIndex = 11
        Me.CheckBox1.Text = "Auto"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 268)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.RadioButton2)
        Me.Controls.Add(Me.RadioButton1)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtBaudrate)
        Me.Controls.Add(Me.txtComport)
        Me.Menu = Me.mainMenu1
        Me.Name = "Form1"
        Me.Text = "CFreader VB Demo"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtComport As System.Windows.Forms.TextBox
    Friend WithEvents txtBaudrate As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
End Class

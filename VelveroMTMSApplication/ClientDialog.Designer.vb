Partial Class ClientDialog
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        MyBase.Dispose(Disposing)
    End Sub

    Friend WithEvents btnKey11 As System.Windows.Forms.Button
    Friend WithEvents btnKey12 As System.Windows.Forms.Button
    Friend WithEvents btnKey10 As System.Windows.Forms.Button
    Friend WithEvents btnKey8 As System.Windows.Forms.Button
    Friend WithEvents btnKey9 As System.Windows.Forms.Button
    Friend WithEvents btnKey7 As System.Windows.Forms.Button
    Friend WithEvents btnKey6 As System.Windows.Forms.Button
    Friend WithEvents btnKey5 As System.Windows.Forms.Button
    Friend WithEvents btnKey2 As System.Windows.Forms.Button
    Friend WithEvents btnKey3 As System.Windows.Forms.Button
    Friend WithEvents btnKey4 As System.Windows.Forms.Button
    Friend WithEvents btnKey1 As System.Windows.Forms.Button
    Friend WithEvents btnIPOS1 As System.Windows.Forms.Button
    Friend WithEvents btn2 As System.Windows.Forms.Button
    Friend WithEvents btnIPOS2 As System.Windows.Forms.Button
    Friend WithEvents btn4 As System.Windows.Forms.Button
    Friend WithEvents btnIPOS3 As System.Windows.Forms.Button
    Friend WithEvents btnIPOS4 As System.Windows.Forms.Button
    Friend WithEvents btn6 As System.Windows.Forms.Button
    Friend WithEvents BtnFunc4 As System.Windows.Forms.Button
    Friend WithEvents BtnFunc1 As System.Windows.Forms.Button
    Friend WithEvents BtnFunc3 As System.Windows.Forms.Button
    Friend WithEvents BtnFunc2 As System.Windows.Forms.Button
    Friend WithEvents btn1 As System.Windows.Forms.Button
    Friend WithEvents btn5 As System.Windows.Forms.Button
    Friend WithEvents btn3 As System.Windows.Forms.Button
    Friend WithEvents lblDisplay As System.Windows.Forms.Label
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents lblDisplayInfo As System.Windows.Forms.Label
    Friend WithEvents pnlDisplay As System.Windows.Forms.Panel
    Friend WithEvents btn7 As System.Windows.Forms.Button
    Friend WithEvents btn8 As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pnlDisplay = New System.Windows.Forms.Panel
        Me.btn8 = New System.Windows.Forms.Button
        Me.btn7 = New System.Windows.Forms.Button
        Me.lblDisplay = New System.Windows.Forms.Label
        Me.lblMessage = New System.Windows.Forms.Label
        Me.txtInput = New System.Windows.Forms.TextBox
        Me.lblDisplayInfo = New System.Windows.Forms.Label
        Me.btn5 = New System.Windows.Forms.Button
        Me.btn4 = New System.Windows.Forms.Button
        Me.btn6 = New System.Windows.Forms.Button
        Me.btn2 = New System.Windows.Forms.Button
        Me.btn3 = New System.Windows.Forms.Button
        Me.btn1 = New System.Windows.Forms.Button
        Me.BtnFunc1 = New System.Windows.Forms.Button
        Me.BtnFunc3 = New System.Windows.Forms.Button
        Me.BtnFunc2 = New System.Windows.Forms.Button
        Me.BtnFunc4 = New System.Windows.Forms.Button
        Me.btnIPOS4 = New System.Windows.Forms.Button
        Me.btnIPOS1 = New System.Windows.Forms.Button
        Me.btnIPOS2 = New System.Windows.Forms.Button
        Me.btnIPOS3 = New System.Windows.Forms.Button
        Me.btnKey11 = New System.Windows.Forms.Button
        Me.btnKey12 = New System.Windows.Forms.Button
        Me.btnKey10 = New System.Windows.Forms.Button
        Me.btnKey8 = New System.Windows.Forms.Button
        Me.btnKey9 = New System.Windows.Forms.Button
        Me.btnKey7 = New System.Windows.Forms.Button
        Me.btnKey6 = New System.Windows.Forms.Button
        Me.btnKey5 = New System.Windows.Forms.Button
        Me.btnKey2 = New System.Windows.Forms.Button
        Me.btnKey3 = New System.Windows.Forms.Button
        Me.btnKey4 = New System.Windows.Forms.Button
        Me.btnKey1 = New System.Windows.Forms.Button
        Me.pnlDisplay.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlDisplay
        '
        Me.pnlDisplay.Controls.Add(Me.btn8)
        Me.pnlDisplay.Controls.Add(Me.btn7)
        Me.pnlDisplay.Controls.Add(Me.lblDisplay)
        Me.pnlDisplay.Controls.Add(Me.lblMessage)
        Me.pnlDisplay.Controls.Add(Me.txtInput)
        Me.pnlDisplay.Controls.Add(Me.lblDisplayInfo)
        Me.pnlDisplay.Controls.Add(Me.btn5)
        Me.pnlDisplay.Controls.Add(Me.btn4)
        Me.pnlDisplay.Controls.Add(Me.btn6)
        Me.pnlDisplay.Controls.Add(Me.btn2)
        Me.pnlDisplay.Controls.Add(Me.btn3)
        Me.pnlDisplay.Controls.Add(Me.btn1)
        Me.pnlDisplay.Controls.Add(Me.BtnFunc1)
        Me.pnlDisplay.Controls.Add(Me.BtnFunc3)
        Me.pnlDisplay.Controls.Add(Me.BtnFunc2)
        Me.pnlDisplay.Controls.Add(Me.BtnFunc4)
        Me.pnlDisplay.Controls.Add(Me.btnIPOS4)
        Me.pnlDisplay.Controls.Add(Me.btnIPOS1)
        Me.pnlDisplay.Controls.Add(Me.btnIPOS2)
        Me.pnlDisplay.Controls.Add(Me.btnIPOS3)
        Me.pnlDisplay.Controls.Add(Me.btnKey11)
        Me.pnlDisplay.Controls.Add(Me.btnKey12)
        Me.pnlDisplay.Controls.Add(Me.btnKey10)
        Me.pnlDisplay.Controls.Add(Me.btnKey8)
        Me.pnlDisplay.Controls.Add(Me.btnKey9)
        Me.pnlDisplay.Controls.Add(Me.btnKey7)
        Me.pnlDisplay.Controls.Add(Me.btnKey6)
        Me.pnlDisplay.Controls.Add(Me.btnKey5)
        Me.pnlDisplay.Controls.Add(Me.btnKey2)
        Me.pnlDisplay.Controls.Add(Me.btnKey3)
        Me.pnlDisplay.Controls.Add(Me.btnKey4)
        Me.pnlDisplay.Controls.Add(Me.btnKey1)
        Me.pnlDisplay.Location = New System.Drawing.Point(40, 8)
        Me.pnlDisplay.Name = "pnlDisplay"
        Me.pnlDisplay.Size = New System.Drawing.Size(704, 552)
        Me.pnlDisplay.TabIndex = 0
        '
        'btn8
        '
        Me.btn8.Enabled = False
        Me.btn8.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn8.Location = New System.Drawing.Point(616, 440)
        Me.btn8.Name = "btn8"
        Me.btn8.Size = New System.Drawing.Size(88, 72)
        Me.btn8.TabIndex = 0
        '
        'btn7
        '
        Me.btn7.Enabled = False
        Me.btn7.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn7.Location = New System.Drawing.Point(528, 440)
        Me.btn7.Name = "btn7"
        Me.btn7.Size = New System.Drawing.Size(88, 72)
        Me.btn7.TabIndex = 1
        '
        'lblDisplay
        '
        Me.lblDisplay.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.lblDisplay.Location = New System.Drawing.Point(0, 48)
        Me.lblDisplay.Name = "lblDisplay"
        Me.lblDisplay.Size = New System.Drawing.Size(704, 104)
        Me.lblDisplay.TabIndex = 2
        Me.lblDisplay.Text = "lblDisplay"
        '
        'lblMessage
        '
        Me.lblMessage.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.lblMessage.Location = New System.Drawing.Point(0, 152)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(704, 32)
        Me.lblMessage.TabIndex = 3
        Me.lblMessage.Text = "lblMessage"
        '
        'txtInput
        '
        Me.txtInput.Enabled = False
        Me.txtInput.Font = New System.Drawing.Font("Arial", 14.25!)
        Me.txtInput.Location = New System.Drawing.Point(0, 184)
        Me.txtInput.MaxLength = 128
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(704, 29)
        Me.txtInput.TabIndex = 4
        Me.txtInput.Text = ""
        '
        'lblDisplayInfo
        '
        Me.lblDisplayInfo.Font = New System.Drawing.Font("Arial", 20.25!, System.Drawing.FontStyle.Bold)
        Me.lblDisplayInfo.Location = New System.Drawing.Point(0, 8)
        Me.lblDisplayInfo.Name = "lblDisplayInfo"
        Me.lblDisplayInfo.Size = New System.Drawing.Size(704, 32)
        Me.lblDisplayInfo.TabIndex = 5
        Me.lblDisplayInfo.Text = "lblDisplayInfo"
        '
        'btn5
        '
        Me.btn5.Enabled = False
        Me.btn5.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn5.Location = New System.Drawing.Point(528, 368)
        Me.btn5.Name = "btn5"
        Me.btn5.Size = New System.Drawing.Size(88, 72)
        Me.btn5.TabIndex = 6
        '
        'btn4
        '
        Me.btn4.Enabled = False
        Me.btn4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn4.Location = New System.Drawing.Point(616, 296)
        Me.btn4.Name = "btn4"
        Me.btn4.Size = New System.Drawing.Size(88, 72)
        Me.btn4.TabIndex = 7
        '
        'btn6
        '
        Me.btn6.Enabled = False
        Me.btn6.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn6.Location = New System.Drawing.Point(616, 368)
        Me.btn6.Name = "btn6"
        Me.btn6.Size = New System.Drawing.Size(88, 72)
        Me.btn6.TabIndex = 8
        '
        'btn2
        '
        Me.btn2.Enabled = False
        Me.btn2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn2.Location = New System.Drawing.Point(616, 224)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(88, 72)
        Me.btn2.TabIndex = 9
        '
        'btn3
        '
        Me.btn3.Enabled = False
        Me.btn3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn3.Location = New System.Drawing.Point(528, 296)
        Me.btn3.Name = "btn3"
        Me.btn3.Size = New System.Drawing.Size(88, 72)
        Me.btn3.TabIndex = 10
        '
        'btn1
        '
        Me.btn1.Enabled = False
        Me.btn1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn1.Location = New System.Drawing.Point(528, 224)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(88, 72)
        Me.btn1.TabIndex = 11
        '
        'BtnFunc1
        '
        Me.BtnFunc1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFunc1.Location = New System.Drawing.Point(264, 224)
        Me.BtnFunc1.Name = "BtnFunc1"
        Me.BtnFunc1.Size = New System.Drawing.Size(88, 72)
        Me.BtnFunc1.TabIndex = 12
        '
        'BtnFunc3
        '
        Me.BtnFunc3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFunc3.Location = New System.Drawing.Point(264, 368)
        Me.BtnFunc3.Name = "BtnFunc3"
        Me.BtnFunc3.Size = New System.Drawing.Size(88, 72)
        Me.BtnFunc3.TabIndex = 13
        '
        'BtnFunc2
        '
        Me.BtnFunc2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFunc2.Location = New System.Drawing.Point(264, 296)
        Me.BtnFunc2.Name = "BtnFunc2"
        Me.BtnFunc2.Size = New System.Drawing.Size(88, 72)
        Me.BtnFunc2.TabIndex = 14
        '
        'BtnFunc4
        '
        Me.BtnFunc4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.BtnFunc4.Location = New System.Drawing.Point(264, 440)
        Me.BtnFunc4.Name = "BtnFunc4"
        Me.BtnFunc4.Size = New System.Drawing.Size(88, 72)
        Me.BtnFunc4.TabIndex = 15
        '
        'btnIPOS4
        '
        Me.btnIPOS4.Enabled = False
        Me.btnIPOS4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnIPOS4.Location = New System.Drawing.Point(440, 296)
        Me.btnIPOS4.Name = "btnIPOS4"
        Me.btnIPOS4.Size = New System.Drawing.Size(88, 72)
        Me.btnIPOS4.TabIndex = 16
        '
        'btnIPOS1
        '
        Me.btnIPOS1.Enabled = False
        Me.btnIPOS1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnIPOS1.Location = New System.Drawing.Point(352, 224)
        Me.btnIPOS1.Name = "btnIPOS1"
        Me.btnIPOS1.Size = New System.Drawing.Size(88, 72)
        Me.btnIPOS1.TabIndex = 17
        '
        'btnIPOS2
        '
        Me.btnIPOS2.Enabled = False
        Me.btnIPOS2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnIPOS2.Location = New System.Drawing.Point(440, 224)
        Me.btnIPOS2.Name = "btnIPOS2"
        Me.btnIPOS2.Size = New System.Drawing.Size(88, 72)
        Me.btnIPOS2.TabIndex = 18
        '
        'btnIPOS3
        '
        Me.btnIPOS3.Enabled = False
        Me.btnIPOS3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btnIPOS3.Location = New System.Drawing.Point(352, 296)
        Me.btnIPOS3.Name = "btnIPOS3"
        Me.btnIPOS3.Size = New System.Drawing.Size(88, 72)
        Me.btnIPOS3.TabIndex = 19
        '
        'btnKey11
        '
        Me.btnKey11.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey11.Location = New System.Drawing.Point(88, 440)
        Me.btnKey11.Name = "btnKey11"
        Me.btnKey11.Size = New System.Drawing.Size(88, 72)
        Me.btnKey11.TabIndex = 20
        '
        'btnKey12
        '
        Me.btnKey12.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey12.Location = New System.Drawing.Point(176, 440)
        Me.btnKey12.Name = "btnKey12"
        Me.btnKey12.Size = New System.Drawing.Size(88, 72)
        Me.btnKey12.TabIndex = 21
        '
        'btnKey10
        '
        Me.btnKey10.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey10.Location = New System.Drawing.Point(0, 440)
        Me.btnKey10.Name = "btnKey10"
        Me.btnKey10.Size = New System.Drawing.Size(88, 72)
        Me.btnKey10.TabIndex = 22
        '
        'btnKey8
        '
        Me.btnKey8.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey8.Location = New System.Drawing.Point(88, 368)
        Me.btnKey8.Name = "btnKey8"
        Me.btnKey8.Size = New System.Drawing.Size(88, 72)
        Me.btnKey8.TabIndex = 23
        '
        'btnKey9
        '
        Me.btnKey9.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey9.Location = New System.Drawing.Point(176, 368)
        Me.btnKey9.Name = "btnKey9"
        Me.btnKey9.Size = New System.Drawing.Size(88, 72)
        Me.btnKey9.TabIndex = 24
        '
        'btnKey7
        '
        Me.btnKey7.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey7.Location = New System.Drawing.Point(0, 368)
        Me.btnKey7.Name = "btnKey7"
        Me.btnKey7.Size = New System.Drawing.Size(88, 72)
        Me.btnKey7.TabIndex = 25
        '
        'btnKey6
        '
        Me.btnKey6.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey6.Location = New System.Drawing.Point(176, 296)
        Me.btnKey6.Name = "btnKey6"
        Me.btnKey6.Size = New System.Drawing.Size(88, 72)
        Me.btnKey6.TabIndex = 26
        '
        'btnKey5
        '
        Me.btnKey5.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey5.Location = New System.Drawing.Point(88, 296)
        Me.btnKey5.Name = "btnKey5"
        Me.btnKey5.Size = New System.Drawing.Size(88, 72)
        Me.btnKey5.TabIndex = 27
        '
        'btnKey2
        '
        Me.btnKey2.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey2.Location = New System.Drawing.Point(88, 224)
        Me.btnKey2.Name = "btnKey2"
        Me.btnKey2.Size = New System.Drawing.Size(88, 72)
        Me.btnKey2.TabIndex = 28
        '
        'btnKey3
        '
        Me.btnKey3.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey3.Location = New System.Drawing.Point(176, 224)
        Me.btnKey3.Name = "btnKey3"
        Me.btnKey3.Size = New System.Drawing.Size(88, 72)
        Me.btnKey3.TabIndex = 29
        '
        'btnKey4
        '
        Me.btnKey4.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey4.Location = New System.Drawing.Point(0, 296)
        Me.btnKey4.Name = "btnKey4"
        Me.btnKey4.Size = New System.Drawing.Size(88, 72)
        Me.btnKey4.TabIndex = 30
        '
        'btnKey1
        '
        Me.btnKey1.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Bold)
        Me.btnKey1.Location = New System.Drawing.Point(0, 224)
        Me.btnKey1.Name = "btnKey1"
        Me.btnKey1.Size = New System.Drawing.Size(88, 72)
        Me.btnKey1.TabIndex = 31
        '
        'ClientDialog
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(794, 575)
        Me.Controls.Add(Me.pnlDisplay)
        Me.Name = "ClientDialog"
        Me.Text = "Form1"
        Me.pnlDisplay.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class

Partial Class ClientDialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every control is Nothing until InitializeComponent runs, so put setup after it.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
End Class

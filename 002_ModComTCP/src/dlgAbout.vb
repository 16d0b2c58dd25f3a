Option Strict Off
Option Explicit On

''' <summary>
''' The About box of ShowAboutBox: the library's title and version, and OK to close it.
''' </summary>
Public Class dlgAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents OK_Button As System.Windows.Forms.Button

    ''' <summary>
    ''' Builds the controls in code. OK_Button is the AcceptButton and carries DialogResult.OK, so
    ''' clicking it or pressing Enter ends a ShowDialog call.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        ' The library's own assembly: My.Application.Info describes the program that loaded it.
        Dim Info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(dlgAbout).Assembly)
        Me.lblTitle = New System.Windows.Forms.Label
        Me.OK_Button = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Location = New System.Drawing.Point(12, 12)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(260, 40)
        Me.lblTitle.Text = Info.Title & vbCrLf & "Version " & Info.Version.ToString
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(197, 60)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.Text = "OK"
        '
        'dlgAbout
        '
        Me.AcceptButton = Me.OK_Button
        Me.ClientSize = New System.Drawing.Size(284, 95)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About " & Info.Title
        Me.ResumeLayout(False)
    End Sub

End Class

''' <summary>
''' The About/Registration window, opened by GALRAVO and by ATZSNConfigure: the title and version,
''' the trial period or the registration, and a box for a registration code that is sent to the
''' licence server through PRITEVIK_Register.
''' </summary>
Public Class ATZ_Server_About
    Inherits System.Windows.Forms.Form

    Friend WithEvents TitleLbl As System.Windows.Forms.Label
    Friend WithEvents TrialLbl As System.Windows.Forms.Label
    Friend WithEvents CodeLbl As System.Windows.Forms.Label
    Friend WithEvents RegCode As System.Windows.Forms.TextBox
    Friend WithEvents RegButton As System.Windows.Forms.Button
    Friend WithEvents AnswerLbl As System.Windows.Forms.Label

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.TitleLbl = New System.Windows.Forms.Label
        Me.TrialLbl = New System.Windows.Forms.Label
        Me.CodeLbl = New System.Windows.Forms.Label
        Me.RegCode = New System.Windows.Forms.TextBox
        Me.RegButton = New System.Windows.Forms.Button
        Me.AnswerLbl = New System.Windows.Forms.Label
        Me.SuspendLayout()
        Me.TitleLbl.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold)
        Me.TitleLbl.Location = New System.Drawing.Point(12, 12)
        Me.TitleLbl.Size = New System.Drawing.Size(356, 24)
        Me.TitleLbl.Text = PRITEVIK_TITLE & " " & Me.GetType.Assembly.GetName.Version.ToString
        Me.TrialLbl.Location = New System.Drawing.Point(12, 44)
        Me.TrialLbl.Size = New System.Drawing.Size(356, 44)
        Me.CodeLbl.Location = New System.Drawing.Point(12, 98)
        Me.CodeLbl.Size = New System.Drawing.Size(110, 20)
        Me.CodeLbl.Text = "Registration code:"
        Me.RegCode.Location = New System.Drawing.Point(124, 95)
        Me.RegCode.Size = New System.Drawing.Size(160, 20)
        Me.RegButton.Location = New System.Drawing.Point(292, 93)
        Me.RegButton.Size = New System.Drawing.Size(76, 24)
        Me.RegButton.Text = "Register"
        Me.AnswerLbl.Location = New System.Drawing.Point(12, 126)
        Me.AnswerLbl.Size = New System.Drawing.Size(356, 36)
        Me.AcceptButton = Me.RegButton
        Me.ClientSize = New System.Drawing.Size(380, 170)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.TitleLbl, Me.TrialLbl, Me.CodeLbl, Me.RegCode, Me.RegButton, Me.AnswerLbl})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "ATZ_Server_About"
        Me.Text = "About/Registration - " & PRITEVIK_TITLE
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Reads the trial file only while DEMOStart still holds the empty Date, then shows the trial
    ''' or registered text.
    ''' </summary>
    Private Sub ATZ_Server_About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A program that has not read the trial file yet reads it here.
        If DEMOStart = Nothing Then AppFileRW()
        ShowTrial()
    End Sub

    ''' <summary>
    ''' Shows the registered line when DEMODays holds 5555. Otherwise it shows the trial dates and
    ''' the days left: DEMODays 4 gives 11 days, and 18 gives -3, which is held at 0.
    ''' </summary>
    Private Sub ShowTrial()
        If DEMODays = 5555 Then
            TrialLbl.Text = "This copy of " & PRITEVIK_TITLE & " is registered."
        Else
            Dim dLeft As Integer = 15 - DEMODays
            If dLeft < 0 Then dLeft = 0
            TrialLbl.Text = "Trial Period from: " & DEMOStart & " -> " & DEMOFin & vbCrLf & "Days left: " & dLeft
        End If
    End Sub

    Private Sub RegButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RegButton.Click
        ' A blank or all-space code returns at once, without asking the licence server.
        If Trim(RegCode.Text) = "" Then Exit Sub
        Dim sAnswer As String = RegisterCode(RegCode.Text)
        If sAnswer = "OK" Then
            AnswerLbl.Text = "Thank you, your copy is now registered."
        Else
            AnswerLbl.Text = "The licence server answered: " & sAnswer
        End If
        ' Runs after either answer, so a successful registration turns the trial text into the
        ' registered line.
        ShowTrial()
    End Sub
End Class

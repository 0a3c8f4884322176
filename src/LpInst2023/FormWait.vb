' A wait dialog that shows progress text while the caller keeps working on the UI thread. Each
' message setter stores or assigns its text, repaints the label at once and pumps pending window
' messages, so updates appear even while the caller is busy. Message1 and ServerMode both rebuild
' the first label from the stored text and the server flag. Every error in these members is
' suppressed.
Option Strict On
Option Explicit On

Namespace LpInst2023
Friend Class FormWait
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' When True, GetLabel1 adds the server-update suffix to the first label.
    ''' </summary>
    Dim mbServer As Boolean
    ''' <summary>
    ''' ラベル1テキストの記憶
    ''' </summary>
    Dim msLabel1 As String = "しばらくお待ちください..."

    Private Sub ButtonOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonOK.Click
        On Error Resume Next
        Me.Close()
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub FormWait_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error Resume Next

        Me.Text = gsAppTitle

        ' Grows the form so the OK button fits: its bottom edge plus the border and title height
        ' plus a 15-pixel margin. For example, Top 100, Height 30 and a frame of 40 give a form
        ' height of 185.
        If Me.Height < ButtonOK.Top + ButtonOK.Height Then
            Me.Height = ButtonOK.Top + ButtonOK.Height + (Me.Height - Me.ClientSize.Height) + 15
        End If
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Friend WriteOnly Property Message1() As String

        Set(ByVal Value As String)
            On Error Resume Next
            msLabel1 = Value
            Me.LabelMessage1.Text = GetLabel1()
            Me.LabelMessage1.Refresh()
            ' DoEvents lets the label repaint and the OK click be handled during the caller's
            ' long-running work.
            System.Windows.Forms.Application.DoEvents()
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property

    Friend Property Message2() As String
        Get
            On Error Resume Next
            Message2 = ThatsNull(Me.LabelMessage2.Text)
            If Err.Number <> 0 Then Err.Clear()
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            Me.LabelMessage2.Text = Value
            Me.LabelMessage2.Refresh()
            System.Windows.Forms.Application.DoEvents()
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property

    Friend Property ServerMode() As Boolean
        Get
            Return mbServer
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            mbServer = Value
            Me.LabelMessage1.Text = GetLabel1()
            Me.LabelMessage1.Refresh()
            System.Windows.Forms.Application.DoEvents()
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property

    ''' <summary>
    ''' Message1 and ServerMode both call this, so the label stays in step whichever one is set
    ''' last.
    ''' </summary>
    Private Function GetLabel1() As String
        If mbServer Then
            Return msLabel1 & " (サーバー更新中)"
        Else
            Return msLabel1
        End If
    End Function


    Friend Property ButtonOKEnabled() As Boolean
        Get
            On Error Resume Next
            ButtonOKEnabled = ButtonOK.Enabled
            If Err.Number <> 0 Then Err.Clear()
        End Get
        Set(ByVal Value As Boolean)
            On Error Resume Next
            ButtonOK.Enabled = Value
            If Err.Number <> 0 Then Err.Clear()
        End Set
    End Property
End Class
End Namespace

' A wait dialog whose two message labels are set by other code through Message1 and Message2. Each
' setter repaints its label and calls DoEvents, so the new text shows even while the caller keeps
' the UI thread busy. The OK button closes the form. Every member uses On Error Resume Next and
' clears any error, so failures are silently ignored.
Namespace LpInst
Friend Class FormWait
	
	Private Sub ButtonOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonOK.Click
        
		On Error Resume Next
		
		Me.Close()
		
		If Err.Number Then Err.Clear()
	End Sub
	
	Private Sub FormWait_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
        
		On Error Resume Next
		
		Me.Text = gsAppTitle
		
		If Err.Number Then Err.Clear()
	End Sub
	
	Private Sub FormWait_VisibleChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.VisibleChanged
		' Mono's ShowDialog disables every open form, this one too when it was shown before (Main
		' shows it, hides it and shows it modally), so the form enables itself when it shows.
		If Me.Visible Then Me.Enabled = True
	End Sub
	
	Friend WriteOnly Property Message1() As String
		Set(ByVal Value As String)
			
			On Error Resume Next
			
			LabelMessage1.Text = Value
			LabelMessage1.Refresh()
			' DoEvents handles pending window messages here, so a click on OK can close the form
			' partway through a caller's update.
			System.Windows.Forms.Application.DoEvents()
			
			If Err.Number Then Err.Clear()
		End Set
	End Property
	
	Friend Property Message2() As String
		
		Get
			
			On Error Resume Next
			
			Message2 = ThatsNull(LabelMessage2.Text)
			
			If Err.Number Then Err.Clear()
		End Get
		
		Set (ByVal Value As String)
			
			On Error Resume Next
			
			LabelMessage2.Text = Value
			LabelMessage2.Refresh()
			System.Windows.Forms.Application.DoEvents()
			
			If Err.Number Then Err.Clear()
		End Set
		
	End Property
	
	
	''' <summary>
	''' The form never sets the OK button's state itself; only this setter changes it.
	''' </summary>
	Friend Property ButtonOKEnabled() As Boolean
		Get
			
			On Error Resume Next
			
			' 状態を返す
			ButtonOKEnabled = ButtonOK.Enabled
			
			If Err.Number Then Err.Clear()
		End Get
		Set (ByVal Value As Boolean)
			
			On Error Resume Next
			
			ButtonOK.Enabled = Value
			
			If Err.Number Then Err.Clear()
		End Set
	End Property
End Class
End Namespace

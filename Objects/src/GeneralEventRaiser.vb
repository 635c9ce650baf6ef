Public MustInherit Class CGeneralEventRaiser
	Public Event Raise_Event(ByVal _Object As Object)

	Protected _RaisedObject As Object

	Protected Sub New()
	End Sub

	Public Sub New(ByVal pObject As Object)
		_RaisedObject = pObject
	End Sub

	Public MustOverride Sub subRaise_Event(ByVal state As Object)

End Class

Public Class CFrameEventRaiser
	Inherits CGeneralEventRaiser

	Public Shadows Event Raise_Event(ByVal FrameData As CFrame)

	'--- This will raise an generalized event to the form level to handle the event of a frame 
	Private _Object As CFrame

	Sub New(ByVal FrameData As CFrame)
		_Object = FrameData
	End Sub

	Public Overrides Sub subRaise_Event(ByVal state As Object)
		RaiseEvent Raise_Event(Me._Object)
	End Sub

End Class

Public Class CCommandEventRaiser
	Inherits CGeneralEventRaiser

	Public Shadows Event Raise_Event(ByVal Command As CCommandFrame)

	'--- This will raise an generalized event to the form level to handle the event of a frame 
	Private _Object As CCommandFrame

	Sub New(ByVal Command As CCommandFrame)
		_Object = Command
	End Sub

	Public Overrides Sub subRaise_Event(ByVal state As Object)
		RaiseEvent Raise_Event(Me._Object)
	End Sub
End Class

Public Class RestartTimer
	Inherits System.Timers.Timer

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal Interval As Integer, Optional ByVal Enabled As Boolean = False)
		Me.Interval = Interval
		Me.Enabled = Enabled
	End Sub

	Public Sub Restart()
		Me.Enabled = False
		Me.Enabled = True
	End Sub
End Class

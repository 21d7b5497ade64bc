' Four rendering states numbered 0 to 3, with None as default.
Namespace Sound.Rendering
	
	Public Enum RenderableState
		None
		PlayingRendered
		PlayingSynth
		Rendered
	End Enum
	
End Namespace

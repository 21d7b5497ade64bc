' Three sustain pedal states: None, SustainOn and SustainOff, with None zero.
Namespace Music.Notation

	Public Enum SustainPedal
		None
		SustainOn
		SustainOff
	End Enum
	
End Namespace

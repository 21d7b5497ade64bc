' Names four waveform shapes, Sine through Saw, numbered 0 to 3.
Namespace Filters.DSP.FM
	Public Enum OscillatorType
		Sine
		Square
		Triangle
		Saw
	End Enum
End Namespace

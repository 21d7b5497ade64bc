' Accidental marks for a note, where None is the default zero value.
Namespace Music.Notation
	
	Public Enum NoteAccident
		None
		Natural
		Sharp
		Flat
	End Enum
	
End Namespace

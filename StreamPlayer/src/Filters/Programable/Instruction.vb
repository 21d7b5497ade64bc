' Fourteen instruction kinds, numbered 0 to 13, with None as zero.
Namespace Filters.Programable
	Public Enum Instruction
		None
		Proc
		Add
		Mul
		RShift
		LShift
		Copy
		_END_EXE
		Value
		OpenPar
		ClosePar
		Comma
		Func
		Register
	End Enum
End Namespace

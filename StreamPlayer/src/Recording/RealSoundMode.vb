' Recording modes None, RecordMix and RecordOver, with None the default zero.
Namespace Recording
	Public Enum RealSoundMode
		None
		RecordMix
		RecordOver
	End Enum
End Namespace

' Delegate type for a function combining a Short and a Byte into a Short.
Namespace Filters
	
	Public Delegate Function Func2(ByVal X As Short, ByVal Y As Byte) As Short
	
End Namespace

' Delegate type for a function mapping one Short to a Short.
Namespace Filters
	
	Public Delegate Function Func1(ByVal X As Short) As Short

End Namespace

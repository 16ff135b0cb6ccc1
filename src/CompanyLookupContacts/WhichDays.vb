''' <summary>
''' Names eight integer values, numbered explicitly from 0 to 7.
''' </summary>
Friend Enum WhichDays
	First = 0
	Second = 1
	Third = 2
	Fourth = 3
	Fifth = 4
	LastFourth = 5
	LastFifth = 6
	Last = 7
End Enum

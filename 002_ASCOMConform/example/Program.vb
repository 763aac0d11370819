' A driver describes itself through IConform, and a conformance checker reads that back.
Module Program
	''' <summary>The driver's side: the errors it raises and commands to try, with their replies.</summary>
	Private Class Driver
		Implements IConform

		''' <summary>
		''' Each read builds a new object with new arrays, so changes a caller makes to what it got
		''' back do not show in the next read.
		''' </summary>
		Public ReadOnly Property ConformErrors() As ConformErrorNumbers Implements IConform.ConformErrors
			Get
				Return New ConformErrorNumbers With {.NotImplemented = {&H80040400, &H800A01B6}, .InvalidValue = {&H80040401, &H80040405}, .ValueNotSet = {&H80040402}}
			End Get
		End Property

		Public ReadOnly Property ConformCommands() As ConformCommandStrings Implements IConform.ConformCommands
			Get
				' Both command sets use CommandBool "EN" but expect opposite ReturnBool values,
				' True here and False in the raw set.
				Return New ConformCommandStrings With {.CommandString = "VR", .ReturnString = "VR1.0", .CommandBlind = "DS", .CommandBool = "EN", .ReturnBool = True}
			End Get
		End Property

		Public ReadOnly Property ConformCommandsRaw() As ConformCommandStrings Implements IConform.ConformCommandsRaw
			Get
				Return New ConformCommandStrings With {.CommandString = "SN", .ReturnString = "SN1234", .CommandBlind = "G0", .CommandBool = "EN", .ReturnBool = False}
			End Get
		End Property
	End Class

	Sub Main()
		' The checker's side, through the interfaces only.
		Dim conform As IConform = New Driver()
		' Only interface types are used from here on, so the check does not depend on the Driver
		' or the concrete classes.
		Dim errors As IConformErrorNumbers = conform.ConformErrors
		Console.WriteLine("NotImplemented: " & Numbers(errors.NotImplemented))
		Console.WriteLine("InvalidValue: " & Numbers(errors.InvalidValue))
		Console.WriteLine("ValueNotSet: " & Numbers(errors.ValueNotSet))
		Show("Commands", conform.ConformCommands)
		Show("Raw commands", conform.ConformCommandsRaw)
	End Sub

	''' <summary>
	''' Hex on a negative Integer gives its 32-bit two's-complement digits, so &amp;H80040400 prints
	''' as &amp;H80040400 rather than with a minus sign; an empty array gives an empty string.
	''' </summary>
	Private Function Numbers(errorNumbers As Integer()) As String
		Return String.Join(", ", errorNumbers.Select(Function(n) "&H" & Hex(n)))
	End Function

	Private Sub Show(title As String, commands As IConformCommandStrings)
		Console.WriteLine(title & ": CommandString " & commands.CommandString & " -> " & commands.ReturnString &
			", CommandBlind " & commands.CommandBlind & ", CommandBool " & commands.CommandBool & " -> " & commands.ReturnBool)
	End Sub
End Module

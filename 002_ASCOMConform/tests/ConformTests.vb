''' <summary>
''' Checks that an IConform implementation hands back exactly the error numbers and command sets it
''' was given, read only through the interfaces. A test-only Driver keeps the three objects passed
''' to its constructor, and the single test fills every field with a distinct value and compares
''' each one on the way out. The normal and raw sets differ in every string and in ReturnBool, so
''' returning one in place of the other fails.
''' </summary>
Public Class ConformTests
	Private Class Driver
		Implements IConform

		''' <summary>
		''' Read-only auto properties can be set only in the constructor, so the values are fixed
		''' once the Driver exists.
		''' </summary>
		Public ReadOnly Property ConformErrors() As ConformErrorNumbers Implements IConform.ConformErrors
		Public ReadOnly Property ConformCommands() As ConformCommandStrings Implements IConform.ConformCommands
		Public ReadOnly Property ConformCommandsRaw() As ConformCommandStrings Implements IConform.ConformCommandsRaw

		Public Sub New(errors As ConformErrorNumbers, commands As ConformCommandStrings, raw As ConformCommandStrings)
			ConformErrors = errors
			ConformCommands = commands
			ConformCommandsRaw = raw
		End Sub
	End Class

	<Fact>
	Public Sub HandsTheCheckerWhatTheDriverSet()
		Dim conform As IConform = New Driver(
			New ConformErrorNumbers With {.NotImplemented = {1024, 1025}, .InvalidValue = {1026}, .ValueNotSet = {1027}},
			New ConformCommandStrings With {.CommandString = "VR", .ReturnString = "VR1.0", .CommandBlind = "DS", .CommandBool = "EN", .ReturnBool = True},
			New ConformCommandStrings With {.CommandString = "SN", .ReturnString = "SN12", .CommandBlind = "G1", .CommandBool = "EX", .ReturnBool = False})

		Dim errors As IConformErrorNumbers = conform.ConformErrors
		Assert.Equal({1024, 1025}, errors.NotImplemented)
		Assert.Equal({1026}, errors.InvalidValue)
		Assert.Equal({1027}, errors.ValueNotSet)
		Dim commands As IConformCommandStrings = conform.ConformCommands
		' Packing the four strings into one array lets a single Assert.Equal check them in order.
		Assert.Equal({"VR", "VR1.0", "DS", "EN"}, {commands.CommandString, commands.ReturnString, commands.CommandBlind, commands.CommandBool})
		Assert.True(commands.ReturnBool)
		Dim raw As IConformCommandStrings = conform.ConformCommandsRaw
		Assert.Equal({"SN", "SN12", "G1", "EX"}, {raw.CommandString, raw.ReturnString, raw.CommandBlind, raw.CommandBool})
		Assert.False(raw.ReturnBool)
	End Sub
End Class

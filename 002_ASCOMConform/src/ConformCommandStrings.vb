''' <summary>
''' Commands for the conformance checker to send, with the replies a driver expects to them.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("9D6E4C2A-3B1F-4A57-8C0D-6E2F9A1B5C74"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ConformCommandStrings
	Implements IConformCommandStrings

	Public Property CommandString() As String Implements IConformCommandStrings.CommandString
	Public Property ReturnString() As String Implements IConformCommandStrings.ReturnString
	Public Property CommandBlind() As String Implements IConformCommandStrings.CommandBlind
	Public Property CommandBool() As String Implements IConformCommandStrings.CommandBool
	Public Property ReturnBool() As Boolean Implements IConformCommandStrings.ReturnBool
End Class

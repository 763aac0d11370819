'tabs=4
'---------------------------------------------------------------------------------
'
' ASCOM Conform -- Client API retrofit support
'
' Description:	Provides for incremental development of the V1 interface
'
' Implements:	ASCOM Conform Interfaces
'				These definitions are used to control Client 
'				Conformance Testing of objects.  They should never
'				be used for production (distributable) objects.
'
'---------------------------------------------------------------------------------
'

''' <summary>
''' The GUID and DispIds form this contract's COM identity, so changing either breaks clients
''' already built or registered against it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("903D0C2C-CE3D-4e27-BD50-3B2C76B7EEE1")> _
Public Interface IConform
	<System.Runtime.InteropServices.DispId(1)> _
	ReadOnly Property ConformErrors() As ConformErrorNumbers
	<System.Runtime.InteropServices.DispId(2)> _
	ReadOnly Property ConformCommands() As ConformCommandStrings
	<System.Runtime.InteropServices.DispId(3)> _
	ReadOnly Property ConformCommandsRaw() As ConformCommandStrings
End Interface

<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("676E4D8C-2CD1-4e63-B55A-B0A1C338C6CE")> _
Public Interface IConformErrorNumbers
	''' <summary>
	''' Each property is an array, so more than one error number can be listed for a case.
	''' </summary>
	<System.Runtime.InteropServices.DispId(1)> _
	Property NotImplemented() As Integer()
	<System.Runtime.InteropServices.DispId(2)> _
	Property InvalidValue() As Integer()
	<System.Runtime.InteropServices.DispId(3)> _
	Property ValueNotSet() As Integer()
End Interface

''' <summary>
''' This interface is dispatch-only, so callers reach members only through these DispIds. Never
''' renumber or reuse one.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("4876295B-6FCC-47c8-AEC9-CF39F1244AEB"), _
System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IConformCommandStrings
	<System.Runtime.InteropServices.DispId(1)> _
	Property CommandString() As String
	<System.Runtime.InteropServices.DispId(2)> _
	Property ReturnString() As String
	<System.Runtime.InteropServices.DispId(3)> _
	Property CommandBlind() As String
	<System.Runtime.InteropServices.DispId(4)> _
	Property CommandBool() As String
	<System.Runtime.InteropServices.DispId(5)> _
	Property ReturnBool() As Boolean
End Interface

''' <summary>
''' The error numbers that a driver raises, handed to the conformance checker through IConform.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.Guid("5B3A2D1E-7C41-4F0B-9E6A-2D8C1B7F4A30"), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ConformErrorNumbers
	Implements IConformErrorNumbers

	Public Property NotImplemented() As Integer() Implements IConformErrorNumbers.NotImplemented
	Public Property InvalidValue() As Integer() Implements IConformErrorNumbers.InvalidValue
	Public Property ValueNotSet() As Integer() Implements IConformErrorNumbers.ValueNotSet
End Class

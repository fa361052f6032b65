''' <summary>
''' Declares one native call that takes an array pointer and a size, both by reference.
''' </summary>
Public Class LibWrap

    Public Declare Function RefArrayOfBytes Lib "..\LIB\PinvokeLib.dll" (ByRef myArray As IntPtr, ByRef size As Integer) As Byte

End Class

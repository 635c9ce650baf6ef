''' <summary>
''' Converts the flag form 1 or "1" to True, with every other Long, Integer, String or Char value
''' giving False, and converts a Boolean back to "1" or "0". The argument's type picks the overload,
''' so passing True gives "1" and passing 2 gives False.
''' </summary>
<Serializable()> _
Public Class CObject


    Public Shared Function BoolCharConversion(ByVal myLong As Long) As Boolean
        'long value to boolean.  if 1, returns true, else returns false
        If myLong = 1 Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function BoolCharConversion(ByVal myInt As Integer) As Boolean
        If myInt = 1 Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function BoolCharConversion(ByVal myString As String) As Boolean
        If myString = "1" Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function BoolCharConversion(ByVal myChar As Char) As Boolean
        If myChar = "1" Then Return True
        Return False
    End Function

    Public Shared Function BoolCharConversion(ByVal myBool As Boolean) As String
        If myBool Then
            Return "1"
        Else
            Return "0"
        End If
    End Function
End Class

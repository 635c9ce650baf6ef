Option Strict On
Option Explicit On

''' <summary>
''' Converts between enum members and display text, where an underscore in a name shows as a space.
''' </summary>
Public Class VariousFunctions

    Public Shared Function EnumToString(ByVal EnumType As System.Type, ByVal value As Object) As String
        Try
            ' A value with no named member yields Nothing, so Replace throws and "Error" is
            ' returned.
            Return System.Enum.GetName(EnumType, CInt(value)).Replace("_", " ")
        Catch
            Return "Error"
        End Try
    End Function

    Public Shared Function StringToEnum(ByVal EnumType As System.Type, ByVal aString As String) As Integer
        Try
            ' An unknown name throws inside Parse and gives -100000.
            Return CInt(System.Enum.Parse(EnumType, aString.Replace(" ", "_")))
        Catch ex As Exception
            ' Error value
            Return -100000
        End Try
    End Function

End Class

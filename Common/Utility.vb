Imports System.Reflection

Public Class Utility
    ''' <summary>
    ''' Names a method as "Class.Method", the prefix of every log line.
    ''' </summary>
    Public Shared Function whoIAm(method As MethodBase) As String
        If method Is Nothing Then Return String.Empty
        Return String.Format("{0}.{1}", If(method.DeclaringType Is Nothing, String.Empty, method.DeclaringType.Name), method.Name)
    End Function
End Class

' Stand-in for the outside NorthernApex library's logger: writes each message at or above the
' chosen level to the console.
Namespace NorthernApex.Logging

    Public Enum LogLevel
        All = 0
        Info = 1
        Warning = 2
        [Error] = 3
        None = 4
    End Enum

End Namespace

Namespace NorthernApex

    ''' <summary>
    ''' Its level is shared, so the level set through the program's default instance rules every
    ''' Log call. The enum stands outside the class, which cannot hold a type and a property of one
    ''' name.
    ''' </summary>
    Public Class Logger

        Public Shared Property LogLevel As Logging.LogLevel = Logging.LogLevel.Warning

        Public Shared Sub Log(ByVal level As Logging.LogLevel, ByVal format As String, ByVal ParamArray args As Object())
            If level < LogLevel OrElse level = Logging.LogLevel.None Then Return
            Dim text As String = format
            If args IsNot Nothing AndAlso args.Length > 0 Then
                ' Some callers give "%s" placeholders, others "{0}".
                text = String.Format(format.Replace("%s", "{0}"), args)
            End If
            Console.WriteLine(String.Format("{0:HH:mm:ss.fff} {1}: {2}", DateTime.Now, level, text))
        End Sub

    End Class

End Namespace

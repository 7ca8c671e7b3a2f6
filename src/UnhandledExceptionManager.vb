''' <summary>
''' Formats exception stack traces for the log files.
''' </summary>
Public Class UnhandledExceptionManager

    ''' <summary>
    ''' One line for a stack frame: "   at Type.Method(ParamType name, ...)", then the file, line
    ''' and column when the frame carries them (a build with its symbol files).
    ''' </summary>
    Public Shared Function StackFrameToString(ByVal sf As System.Diagnostics.StackFrame) As String
        Dim sb As New System.Text.StringBuilder()
        Dim mi As System.Reflection.MethodBase = sf.GetMethod()

        sb.Append("   at ")
        If mi Is Nothing Then
            sb.Append("<unknown method>")
        Else
            If mi.DeclaringType IsNot Nothing Then
                sb.Append(mi.DeclaringType.FullName)
                sb.Append(".")
            End If
            sb.Append(mi.Name)
            sb.Append("(")
            Dim bFirst As Boolean = True
            For Each objParam As System.Reflection.ParameterInfo In mi.GetParameters()
                If Not bFirst Then sb.Append(", ")
                bFirst = False
                sb.Append(objParam.ParameterType.Name)
                sb.Append(" ")
                sb.Append(objParam.Name)
            Next
            sb.Append(")")
        End If

        Dim szFile As String = sf.GetFileName()
        If szFile IsNot Nothing AndAlso szFile.Length > 0 Then
            sb.Append(" in ")
            sb.Append(System.IO.Path.GetFileName(szFile))
            sb.Append(": line ")
            sb.Append(sf.GetFileLineNumber())
            sb.Append(", col ")
            sb.Append(sf.GetFileColumnNumber())
        End If
        sb.Append(vbNewLine)

        Return sb.ToString()
    End Function

End Class

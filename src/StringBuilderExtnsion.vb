' Adds AppendFormatLine to StringBuilder, which formats the arguments, appends a line break and
' returns the builder for chaining.
Imports System.Text

Module StringBuilderExtnsion
    <System.Runtime.CompilerServices.Extension()> _
   Public Function AppendFormatLine(ByVal obj As System.Text.StringBuilder, ByVal format As String, ByVal ParamArray args() As Object) As StringBuilder
        Return obj.AppendFormat(format, args).AppendLine()
    End Function
End Module

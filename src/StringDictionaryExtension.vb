Imports System.Runtime.CompilerServices

''' <summary>
''' StringDictionary extension
''' </summary>
Module StringDictionaryExtension
    ''' <summary>
    ''' 指定した値を持つ最初の要素のキーを返します
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function FindFirstKeyByValue(ByVal obj As System.Collections.Specialized.StringDictionary, ByVal SearchValue As String) As String
        For Each key As Object In obj.Keys
            ' StringDictionary stores keys in lower case, so the returned key may differ in case
            ' from the one added. The value match is case-sensitive.
            If obj(CStr(key)).Equals(SearchValue) Then
                Return CStr(key)
            End If
        Next
        ' An empty string means no element holds the value.
        Return String.Empty
    End Function
    ''' <summary>
    ''' キーの最大値の次の数値を返します
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function MaxKeyNo(ByVal obj As System.Collections.Specialized.StringDictionary) As String
        ' Starting at "0" makes an empty dictionary return "1". Keys "1", "2" and "10" compare as
        ' numbers and return "11". A non-numeric key stays the greatest once it is found.
        Dim max As Object = "0"
        For Each key As Object In obj.Keys
            If IsNumeric(key) Then
                If IsNumeric(max) AndAlso CInt(key) > CInt(max) Then max = key
            Else
                If key.ToString > max.ToString Then max = key
            End If
        Next
        ' If the greatest key is not numeric, numbering restarts at "1".
        If IsNumeric(max) Then
            Return CStr(CInt(max) + 1)
        End If
        Return "1"
    End Function
End Module

''' <summary>
''' Named substrings in templates, such as "Custom|Project" in "&lt;Custom|Project&gt;".
''' </summary>
Friend Module StringFunctions
    ''' <summary>
    ''' Returns the next name between open and close at or after pos, counted from 0, and leaves
    ''' pos just past it. Where there is none, pos is set to 0.
    ''' </summary>
    Public Function sGetNamedSubString(ByRef pos As Integer, ByVal text As String, ByVal open As String, ByVal close As String) As String
        Dim first As Integer = text.IndexOf(open, pos, StringComparison.Ordinal)
        If first >= 0 Then
            Dim last As Integer = text.IndexOf(close, first + open.Length, StringComparison.Ordinal)
            If last >= 0 Then
                pos = last + close.Length
                Return text.Substring(first + open.Length, last - first - open.Length)
            End If
        End If
        pos = 0
        Return ""
    End Function

    ''' <summary>
    ''' Puts value where the name stands between open and close.
    ''' </summary>
    Public Function sReplaceNamedSubString(ByVal text As String, ByVal name As String, ByVal value As String, ByVal open As String, ByVal close As String) As String
        Return text.Replace(open & name & close, value)
    End Function
End Module

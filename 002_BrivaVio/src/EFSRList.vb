' Writes a string-keyed dictionary as (key=value, ...) text, URL-encoding keys and values and
' writing nested EFSRList values as nested lists, e.g. (a=1, b=(c=x%28y%29)).
Imports System.Web

''' <summary>
''' Represents a key/value structure that serializes itself as (key=value, ...) with URL-encoded keys and values.
''' </summary>
Public Class EFSRList
    Inherits Dictionary(Of String, Object)

    Public Overrides Function ToString() As String
        Dim result As New System.Text.StringBuilder()
        Serialize(result)
        Return result.ToString()
    End Function
    Public Function SafeUrlEncode(ByVal s As Object) As String
        ' UrlEncode leaves parentheses as they are, so they are escaped here to keep them from
        ' being read as list delimiters.
        Return CStr(System.Web.HttpUtility.UrlEncode(s)).Replace("(", "%28").Replace(")", "%29")
    End Function

    Public Sub Serialize(ByVal out As System.Text.StringBuilder)
        out.Append("(")
        Dim iter As Dictionary(Of String, Object).Enumerator = Me.GetEnumerator()
        Dim sep As Boolean = False
        While iter.MoveNext()
            ' sep turns True after the first entry, so ", " only goes between entries, and an
            ' empty list gives "()".
            If sep Then
                out.Append(", ")
            End If
            sep = True
            out.Append(Me.SafeUrlEncode(iter.Current.Key))
            out.Append("=")
            If TypeOf iter.Current.Value Is EFSRList Then
                ' A nested list appends to the same builder without encoding, so its delimiters
                ' stay readable.
                CType(iter.Current.Value, EFSRList).Serialize(out)
            Else
                Dim val As Object = iter.Current.Value
                ' A Nothing value is written as empty, giving "key=".
                If val Is Nothing Then
                    val = ""
                End If
                out.Append(Me.SafeUrlEncode(val.ToString()))
            End If
        End While
        out.Append(")")
    End Sub
End Class

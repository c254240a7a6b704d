' Stand-in for the Exchange store: a folder named by the environment variable BACKOFFICESTORAGE.
' The URL file://./backofficestorage/<rest> is the path $BACKOFFICESTORAGE/<rest>. An item is one
' text file <name>.EML holding one property a line, "<property name>=<value>", a newline inside a
' value written \n, dates ISO 8601 UTC, and one "attendee=<address>" line per attendee.
Namespace ADODB

    Friend Module Store
        Friend Const UrlPrefix As String = "file://./backofficestorage/"
        Friend Const PermanentUrl As String = "http://schemas.microsoft.com/exchange/permanenturl"
        Friend Const UidProperty As String = "urn:schemas:calendar:uid"
        Private Const DateFormat As String = "yyyy-MM-dd\THH:mm:ss\Z"

        Friend Function PathOf(ByVal url As String) As String
            If url Is Nothing OrElse Not url.StartsWith(UrlPrefix, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Not a store URL: " & url)
            End If
            Return Path.Combine(Environment.GetEnvironmentVariable("BACKOFFICESTORAGE"), url.Substring(UrlPrefix.Length))
        End Function

        Friend Function UrlOf(ByVal filePath As String) As String
            Dim root As String = Path.GetFullPath(Environment.GetEnvironmentVariable("BACKOFFICESTORAGE")).TrimEnd("/"c)
            Return UrlPrefix & Path.GetFullPath(filePath).Substring(root.Length + 1)
        End Function

        ''' <summary>A value as the store hands it out: dates as UTC dates, the rest as text.</summary>
        Friend Function Typed(ByVal value As String) As Object
            Dim d As Date
            If value Is Nothing Then Return DBNull.Value
            If Date.TryParseExact(value, DateFormat, Globalization.CultureInfo.InvariantCulture, _
                                  Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal, d) Then Return d
            Return value
        End Function

        Friend Function AsText(ByVal value As Object) As String
            If TypeOf value Is Date Then Return CDate(value).ToUniversalTime().ToString(DateFormat, Globalization.CultureInfo.InvariantCulture)
            Return CStr(value)
        End Function
    End Module

    ''' <summary>One item file of the store.</summary>
    Friend Class StoreItem
        Friend FilePath As String
        Friend ReadOnly Properties As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Attendees As New List(Of String)

        Friend Shared Function Load(ByVal filePath As String) As StoreItem
            Dim item As New StoreItem With {.FilePath = filePath}
            For Each line As String In File.ReadAllLines(filePath)
                Dim eq As Integer = line.IndexOf("="c)
                If eq <= 0 Then Continue For
                Dim value As String = line.Substring(eq + 1).Replace("\n", vbLf)
                If line.Substring(0, eq).Equals("attendee", StringComparison.OrdinalIgnoreCase) Then
                    item.Attendees.Add(value)
                Else
                    item.Properties(line.Substring(0, eq)) = value
                End If
            Next
            Return item
        End Function

        Friend Function GetValue(ByVal name As String) As Object
            ' The permanent URL here is just the file's current URL, so unlike Exchange's
            ' permanent URL it changes when the item file is moved or renamed.
            If name.Equals(PermanentUrl, StringComparison.OrdinalIgnoreCase) Then Return UrlOf(FilePath)
            Dim value As String = Nothing
            Properties.TryGetValue(name, value)
            Return Typed(value)
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            If value Is Nothing OrElse IsDBNull(value) Then
                Properties.Remove(name)
            Else
                Properties(name) = AsText(value)
            End If
        End Sub

        Friend Function Field(ByVal name As String) As Field
            Return New Field(Function() GetValue(name), Sub(v) SetValue(name, v))
        End Function

        Friend Sub Save()
            Dim lines As New List(Of String)
            For Each p As KeyValuePair(Of String, String) In Properties
                lines.Add(p.Key & "=" & p.Value.Replace(vbCrLf, vbLf).Replace(vbLf, "\n"))
            Next
            For Each a As String In Attendees
                lines.Add("attendee=" & a)
            Next
            File.WriteAllLines(FilePath, lines)
        End Sub
    End Class

End Namespace

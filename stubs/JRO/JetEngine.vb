' Stand-in for JRO (Jet and Replication Objects), a Windows COM library that is not to be had here.
' CompactDatabase copies the source database file into the new destination file; it does not compact.

Public Class JetEngine

    Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
        ' Fails, as the real one does, when the destination exists or the source can't be read.
        IO.File.Copy(DataSource(SourceConnection), DataSource(DestConnection), False)
    End Sub

    Private Function DataSource(ByVal Connection As String) As String
        For Each sPart As String In Split(Connection, ";")
            If sPart.StartsWith("Data Source=") Then Return Mid(sPart, Len("Data Source=") + 1)
        Next
        Return ""
    End Function

End Class

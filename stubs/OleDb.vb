' Stand-in for the two System.Data.OleDb classes that ExportLog calls, compiled in off Windows only,
' where there is no Jet OLE DB provider. Fill hands the reading to mdbtools (mdb-export).
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly selectText As String
        Private ReadOnly connection As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            selectText = selectCommandText
            connection = selectConnection
        End Sub

        ' Reads the table that the select names from the file that Data Source names; throws when
        ' mdb-export cannot read either.
        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim settings As New Common.DbConnectionStringBuilder With {.ConnectionString = connection.ConnectionString}
            Dim file As String = settings("Data Source").ToString.Replace("\", "/")
            Dim table As String = selectText.Substring(selectText.LastIndexOf(" ") + 1)
            Dim start As New ProcessStartInfo("mdb-export", """" & file & """ " & table) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True,
                .StandardOutputEncoding = Text.Encoding.UTF8}
            Dim csv, errors As String
            Using export As Process = Process.Start(start)
                csv = export.StandardOutput.ReadToEnd
                errors = export.StandardError.ReadToEnd
                export.WaitForExit()
                If export.ExitCode <> 0 Then Throw New InvalidOperationException(file & ": " & errors)
            End Using

            Dim rows As Integer = 0
            Using parser As New FileIO.TextFieldParser(New IO.StringReader(csv)) With {.TrimWhiteSpace = False}
                parser.SetDelimiters(",")
                For Each name As String In parser.ReadFields
                    dataTable.Columns.Add(name)
                Next
                While Not parser.EndOfData
                    dataTable.Rows.Add(parser.ReadFields)
                    rows += 1
                End While
            End Using
            Return rows
        End Function
    End Class

End Namespace

' Finds each user profile folder's application data folder, copies its logbook database into an
' Old subfolder and writes the copy's rows to an ADIF text file beside it. Main rebuilds each
' profile's path and chooses the database source, then ExportLogToADIF reads the field list and
' writes one record per row. The profile named by the first argument is exported from its existing
' Old copy, with no copy step. Any exception for a profile is discarded, so the loop goes on to
' the next.
Imports System.IO
Imports System.Environment
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions

Module MainModule

    Sub Main(ByVal args() As String)
        Dim namedProfile As String = If(args.Length > 0, args(0), "")
        Dim localAppData As String
        Dim appDataSuffix As String
        Dim profileRoot As String
        Dim profileRootDir As DirectoryInfo

        localAppData = GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' The local application data path is split around the current user name, matched as
        ' plain text. For example, "C:\Users\X\AppData\Local" gives profileRoot "C:\Users\" and
        ' appDataSuffix "\AppData\Local", so each profile folder is rebuilt as root + name + suffix.
        Dim splitApData() As String = Regex.Split(localAppData, Regex.Escape(Environment.UserName))
        profileRoot = splitApData(0)
        appDataSuffix = splitApData(1)
        profileRootDir = New DirectoryInfo(profileRoot)

        For Each profileDir As DirectoryInfo In profileRootDir.GetDirectories
            Dim apDir As String = profileRoot & profileDir.Name & appDataSuffix & "\" & "Airlink Express"
            Try
                If profileDir.Name = namedProfile Then
                    ' For the named profile, the folder and file checks are skipped and only the
                    ' copy already in Old is exported.
                    ExportLogToADIF(apDir & "\Old\" & "logbook.mdb", apDir)
                Else
                    If (System.IO.Directory.Exists(apDir)) Then
                        If (Not System.IO.Directory.Exists(apDir & "\Old")) Then
                            System.IO.Directory.CreateDirectory(apDir & "\Old")
                        End If
                        If (System.IO.File.Exists(apDir & "\" & "logbook.mdb")) Then
                            ' Overwriting replaces the previous run's copy, and the export reads
                            ' this copy rather than the live file.
                            System.IO.File.Copy(apDir & "\" & "logbook.mdb", apDir & "\Old\" & "logbook.mdb", True)
                        End If
                        ExportLogToADIF(apDir & "\Old\" & "logbook.mdb", apDir)
                    End If
                End If
            Catch ex As Exception
            End Try                     'ignore the exception.
        Next

    End Sub

    Private Sub ExportLogToADIF(ByVal dbFullPath As String, ByVal apDir As String)
        ' The file holds one field name per line, and each name serves as both the column name and
        ' the ADIF tag.
        Dim sr As New StreamReader(apDir & "\ADIF2keywords.txt")
        Dim keywords(150) As String
        Dim j As Integer = 0
        While (sr.Peek <> -1)
            keywords(j) = sr.ReadLine
            j += 1
        End While
        sr.Close()
        Dim keywordCount As Integer = j

        Dim splitResult() As String = dbFullPath.Split("\"c)
        Dim dbpath As String = ""

        'Restore the full databasepath.
        dbpath = splitResult(0)    'Drive name
        ' The last path segment, the file name, is dropped. For example, "C:\a\Old\logbook.mdb"
        ' gives "C:\a\Old", so oldlog.adi is written beside the copy.
        For i As Integer = 1 To splitResult.Length - 2
            dbpath = dbpath & "\" & splitResult(i)
        Next

        Dim logadifullfilename As String = dbpath & "\oldlog.adi"

        Using log As New StreamWriter(logadifullfilename)
            ' The text before <EOH> forms the ADIF header.
            log.Write("Log export from Airlink Express by N0CALL" & vbCrLf & "<EOH>" & vbCrLf)

            Dim dAdpt As OleDbDataAdapter
            Dim dCon As OleDbConnection
            Dim dTable As DataTable
            Dim dRow As DataRow

            dCon = New OleDbConnection
            dCon.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbFullPath & ";Persist Security Info=True"
            dAdpt = New OleDbDataAdapter("Select * From logbook", dCon)
            dTable = New DataTable
            dAdpt.Fill(dTable)
            For i As Integer = 0 To dTable.Rows.Count - 1
                dRow = dTable.Rows.Item(i)
                For j = 0 To keywordCount - 1
                    Try
                        ' Empty values are left out. A keyword with no matching column throws, and
                        ' the catch skips it. A value "ABC" under keyword CALL is written as
                        ' "<CALL:3>ABC ".
                        If (dRow.Item(keywords(j)).ToString.Length > 0) Then
                            log.Write("<" & keywords(j) & ":" & dRow.Item(keywords(j)).ToString.Length.ToString & ">" & dRow.Item(keywords(j)).ToString & " ")
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' <EOR> closes each row's record.
                log.Write("<EOR>" & vbCrLf)
            Next

        End Using
    End Sub

End Module

Imports System.IO
Imports Xunit

' Each test lays out a profiles folder like C:\Users and starts the program as ExportLog.exe alice.
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' Fresh temporary folder per test instance, laid out like a profiles folder with one subfolder
    ''' per user name; Dispose removes it.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Private Const Header As String = "Log export from Airlink Express by N0CALL" & vbCrLf & "<EOH>" & vbCrLf
    ''' <summary>
    ''' Field lengths count characters, for example NAME:9 for Bob, "Jr" including the comma, space
    ''' and both quotes.
    ''' </summary>
    Private Const ExpectedA As String = Header & "<CALL:5>N0CAL <BAND:3>20m <NAME:9>Bob, ""Jr"" <QSO_DATE:8>20260101 <EOR>" & vbCrLf &
        "<CALL:5>K1ABC <BAND:3>40m <EOR>" & vbCrLf

    Public Sub New()
        ' On non-Windows .NET, the local application data folder follows XDG_DATA_HOME, so the
        ' running user's local data lands inside root beside the other test profiles.
        Dim xdg As String = Path.Combine(root, Environment.UserName, "AppData", "Local")
        Directory.CreateDirectory(xdg)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", xdg)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    ' Makes name's app folder, with its keywords file unless keywords is Nothing.
    Private Function AppFolder(name As String, keywords As String) As String
        Dim folder As String = Path.Combine(root, name, "AppData", "Local", "Airlink Express")
        Directory.CreateDirectory(folder)
        If keywords IsNot Nothing Then File.WriteAllText(Path.Combine(folder, "ADIF2keywords.txt"), keywords)
        Return folder
    End Function

    ''' <summary>
    ''' Logbook fixtures are read from the test output folder, so they must be copied there at build
    ''' time.
    ''' </summary>
    Private Shared Function TestLogbook(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    <Fact>
    Public Sub OtherProfileIsCopiedToOldAndExported()
        Dim bob As String = AppFolder("bob", "CALL" & vbLf & "BAND" & vbLf & "FREQ" & vbLf & "NAME" & vbLf & "QSO_DATE" & vbLf)
        ' FREQ is listed in bob's keywords, yet ExpectedA holds no FREQ field for either record.
        File.Copy(TestLogbook("logbook-a.mdb"), Path.Combine(bob, "logbook.mdb"))

        MainModule.Main({"alice"})

        ' Only bob's profile has a logbook, so the "alice" argument does not limit the export to
        ' that profile; the Old copy must match the live logbook byte for byte.
        Assert.Equal(File.ReadAllBytes(Path.Combine(bob, "logbook.mdb")), File.ReadAllBytes(Path.Combine(bob, "Old", "logbook.mdb")))
        Assert.Equal(ExpectedA, File.ReadAllText(Path.Combine(bob, "Old", "oldlog.adi")))
    End Sub

    <Fact>
    Public Sub NamedProfileIsExportedFromItsOldCopy()
        Dim alice As String = AppFolder("alice", "CALL" & vbLf & "BAND" & vbLf & "NAME" & vbLf & "QSO_DATE" & vbLf)
        File.Copy(TestLogbook("logbook-b.mdb"), Path.Combine(alice, "logbook.mdb"))
        Directory.CreateDirectory(Path.Combine(alice, "Old"))
        ' An existing Old copy takes precedence: the live logbook is logbook-b, yet the export
        ' matches logbook-a and the Old copy stays unchanged.
        File.Copy(TestLogbook("logbook-a.mdb"), Path.Combine(alice, "Old", "logbook.mdb"))

        MainModule.Main({"alice"})

        Assert.Equal(File.ReadAllBytes(TestLogbook("logbook-a.mdb")), File.ReadAllBytes(Path.Combine(alice, "Old", "logbook.mdb")))
        Assert.Equal(ExpectedA, File.ReadAllText(Path.Combine(alice, "Old", "oldlog.adi")))
    End Sub

    <Fact>
    Public Sub ProfilesThatCannotBeExportedAreSkipped()
        ' Carol has no app folder, dave has no keywords file, and erin lists only CALL and BAND.
        Directory.CreateDirectory(Path.Combine(root, "carol", "AppData", "Local"))
        File.Copy(TestLogbook("logbook-a.mdb"), Path.Combine(AppFolder("dave", Nothing), "logbook.mdb"))
        Dim erin As String = AppFolder("erin", "CALL" & vbLf & "BAND" & vbLf)
        File.Copy(TestLogbook("logbook-b.mdb"), Path.Combine(erin, "logbook.mdb"))

        MainModule.Main({"alice"})

        Assert.False(Directory.Exists(Path.Combine(root, "carol", "AppData", "Local", "Airlink Express")))
        ' Only the listed keywords appear, with BAND:2 for the two characters of 2m.
        Assert.Equal(Header & "<CALL:5>W1XYZ <BAND:2>2m <EOR>" & vbCrLf,
                     File.ReadAllText(Path.Combine(erin, "Old", "oldlog.adi")))
    End Sub
End Class

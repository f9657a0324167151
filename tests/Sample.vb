Imports Baudokumentation.Core
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The example's sample input, opened as the example (the host's part) opens it.</summary>
Friend Module Sample
    ''' <summary>
    ''' Camera ids K1 to K3 and room ids R1 and R2 of the sample, which the tests compare as exact
    ''' text.
    ''' </summary>
    Public Const K1 As String = "100200-001-001-001-901"
    Public Const K2 As String = "100200-001-001-001-902"
    Public Const K3 As String = "100200-001-001-001-903"
    Public Const R1 As String = "100200-001-001-001-001"
    Public Const R2 As String = "100200-001-001-001-002"
    Public ReadOnly Folder As String = FindUp(Path.Combine("example", "sample"))
    Public ReadOnly Template As String = FindUp(Path.Combine("src", "360_Rundgang"))

    ''' <summary>
    ''' Walks up from the test's base directory until relative exists below it. Trimming the
    ''' trailing separator matters: GetDirectoryName("C:\repo\bin\") only drops the separator, while
    ''' "C:\repo\bin" gives "C:\repo". If no folder matches, the root's parent is Nothing and
    ''' Path.Combine throws.
    ''' </summary>
    Private Function FindUp(relative As String) As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, relative))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(dir, relative)
    End Function

    ''' <summary>
    ''' Only a unique name is made and the folder is not created, so a test can check whether an
    ''' export created it.
    ''' </summary>
    Public Function TempPath() As String
        Return Path.Combine(Path.GetTempPath(), "baudoku_" & Guid.NewGuid.ToString("N"))
    End Function

    ''' <summary>
    ''' Tests read the drawing afterwards from XMLDoc.CurrentXMLDoc, a Shared member that every test
    ''' replaces, and the assembly runs tests one at a time.
    ''' </summary>
    Public Function DesktopInfo(ByRef ds As TORTERIODataSource) As Doku360Info
        Return Example.Program.OpenDesktop(Folder, ds)
    End Function

    Public Function WebInfo(ByRef ds As TORTERIODataSource) As Doku360Info
        Return Example.Program.OpenWeb(Folder, ds)
    End Function

    ''' <summary>Runs the example's export on the sample into dest (a new folder by default); returns dest.</summary>
    Public Function Export(Optional configure As Action(Of Doku360Info) = Nothing, Optional dest As String = Nothing) As String
        Dim ds As TORTERIODataSource = Nothing
        Dim info = DesktopInfo(ds)
        ' The cameras are collected before configure runs, so configure sees and can change the
        ' filled info.
        Dokumentation360.GetDokuCams(info)
        configure?.Invoke(info)
        dest = If(dest, TempPath())
        Call New Export360(Template, dest, info).ExportDoku(ds)
        Return dest
    End Function

    Public Function Count(text As String, part As String) As Integer
        ' Counts non-overlapping matches: "abab" with "ab" gives (4 - 0) \ 2 = 2; an empty part
        ' makes Replace throw.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function
End Module

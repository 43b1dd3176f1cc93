Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Runs the built app/ExecuteVoluMill.exe under Mono, as the CAD host starts it, each test in a
''' fresh folder holding a copy of app/ and a Temp folder beside it.
''' </summary>
Public Class JobTests
  ''' <summary>
  ''' Resolves to the app folder four directory levels above the test output folder.
  ''' </summary>
  Private Shared ReadOnly AppFolder As String =
    Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "app"))

  ' Three vertices: (0, 0), (50, 0), (50, 30), and the toolpath the stand-in makes of them.
  Private Shared ReadOnly PartToolpath As Double() = {0.0, 0.0, 50.0, 0.0, 50.0, 30.0}
  ''' <summary>
  ''' Group code 0 names the entity, and each 10/20 pair is one x/y vertex, in the same order as
  ''' PartToolpath. The trailing empty string ends the text with a newline.
  ''' </summary>
  Private Shared ReadOnly Part As String = String.Join(vbLf,
    "0", "SECTION", "2", "ENTITIES", "0", "LWPOLYLINE",
    "10", "0", "20", "0", "10", "50", "20", "0", "10", "50", "20", "30",
    "0", "ENDSEC", "0", "EOF", "")
  ''' <summary>
  ''' Holds a section with no entities, so there is no polyline to mill.
  ''' </summary>
  Private Shared ReadOnly NoPart As String = String.Join(vbLf, "0", "SECTION", "0", "ENDSEC", "0", "EOF", "")
  ''' <summary>
  ''' Points turns these two Hole elements into "10,5" and "40.5,25".
  ''' </summary>
  Private Const Holes As String = "<PreDrill><Hole x=""10"" y=""5""/><Hole x=""40.5"" y=""25""/></PreDrill>"

  ''' <summary>
  ''' xUnit creates a new class instance for each test, so every test gets its own root folder.
  ''' </summary>
  Private ReadOnly root As String = Directory.CreateTempSubdirectory("volumill").FullName

  Private Function TempFile(name As String) As String
    Return Path.Combine(root, "Temp", name)
  End Function

  Private Sub WriteJob(dxf As String, Optional preDrill As String = Nothing)
    Directory.CreateDirectory(Path.Combine(root, "Temp"))
    File.WriteAllText(TempFile("ToVoluMill.xml"), "<Job/>")
    File.WriteAllText(TempFile("ToVoluMill.dxf"), dxf)
    ' The pre-drill file is written only when given, which is why the normal job expects exactly
    ' three Temp files.
    If preDrill IsNot Nothing Then File.WriteAllText(TempFile("ToVoluMillPreDrill.xml"), preDrill)
  End Sub

  Private Sub Run(Optional withEngine As Boolean = True)
    Dim app = Path.Combine(root, "app")
    ' The copy of app/ is made by the first run; a second run starts the same copy again.
    If Not Directory.Exists(app) Then
      Directory.CreateDirectory(app)
      For Each entry In New DirectoryInfo(AppFolder).GetFiles()
        Dim target = Path.Combine(app, entry.Name)
        ' Leaving out every .dll makes the run start without the engine.
        If Not withEngine AndAlso entry.Name.EndsWith(".dll") Then Continue For
        ' Symbolic links are recreated with the same target instead of being copied as files.
        If entry.LinkTarget IsNot Nothing Then
          File.CreateSymbolicLink(target, entry.LinkTarget)
        Else
          entry.CopyTo(target)
        End If
      Next
    End If
    Dim start As New ProcessStartInfo("mono", Path.Combine(app, "ExecuteVoluMill.exe")) With {
      .UseShellExecute = False, .RedirectStandardOutput = True}
    ' Makes Mono ignore case and backslash differences in the file paths the program uses.
    start.Environment("MONO_IOMAP") = "all"
    Using program = Process.Start(start)
      ' Draining stdout before waiting keeps the child from blocking on a full pipe.
      program.StandardOutput.ReadToEnd()
      program.WaitForExit()
    End Using
  End Sub

  Private Function Toolpath() As Double()
    Dim bytes = File.ReadAllBytes(TempFile("ToXCAP.dat"))
    ' Each double takes 8 bytes, so a 48-byte file gives 6 values, matching PartToolpath.
    Dim values(bytes.Length \ 8 - 1) As Double
    Buffer.BlockCopy(bytes, 0, values, 0, bytes.Length)
    Return values
  End Function

  Private Function Points(xmlFile As String) As String()
    Return XDocument.Load(TempFile(xmlFile)).Root.Elements().
      Select(Function(e) e.Attribute("x").Value & "," & e.Attribute("y").Value).ToArray()
  End Function

  Private Function Log() As String()
    Return File.ReadAllLines(TempFile("ErrorFromVolumill.txt"))
  End Function

  Private Function TempFiles() As String()
    ' Sorting the names makes the comparison independent of directory order.
    Return Directory.GetFiles(Path.Combine(root, "Temp")).Select(AddressOf Path.GetFileName).Order().ToArray()
  End Function

  <Fact>
  Public Sub NormalJobWritesTheToolpathOnly()
    WriteJob(Part)
    Run()
    Assert.Equal(PartToolpath, Toolpath())
    Assert.Equal({"ToVoluMill.dxf", "ToVoluMill.xml", "ToXCAP.dat"}, TempFiles())
  End Sub

  <Fact>
  Public Sub PreDrillJobWritesTheToolpathHolesAndHelixes()
    WriteJob(Part, Holes)
    Run()
    Assert.Equal(PartToolpath, Toolpath())
    Assert.Equal({"10,5", "40.5,25"}, Points("ToXcapPreDrill.xml"))
    Assert.Equal({"10,5", "40.5,25"}, Points("OutHelixesPath.xml"))
  End Sub

  <Fact>
  Public Sub EngineErrorIsAppendedWithATimestamp()
    WriteJob(NoPart)
    Run()
    ' A second run of the same job must add a second line, so the log is appended rather than
    ' overwritten.
    Run()
    Dim lines = Log()
    Assert.Equal(2, lines.Length)
    ' Only the shape is checked: a non-space start and a digit just before the code.
    Assert.All(lines, Sub(line) Assert.Matches("^\S.*\d: -1023 : Aucune pièce définie\s*$", line))
    Assert.False(File.Exists(TempFile("ToXCAP.dat")))
  End Sub

  <Fact>
  Public Sub PreDrillErrorWritesNothingElse()
    WriteJob(Part, "<PreDrill/>")
    Run()
    Assert.Matches("\d: -1025 : Données de trous pré-percés corrompues\s*$", Assert.Single(Log()))
    Assert.Equal({"ErrorFromVolumill.txt", "ToVoluMill.dxf", "ToVoluMill.xml", "ToVoluMillPreDrill.xml"}, TempFiles())
  End Sub

  <Fact>
  Public Sub ToolpathErrorIsLoggedAndStopsTheHoleFiles()
    WriteJob(Part, Holes)
    ' A directory at the output path makes writing the toolpath fail.
    Directory.CreateDirectory(TempFile("ToXCAP.dat"))
    Run()
    Assert.Matches("\d: -1007 : Erreur interne de VoluMill$", Assert.Single(Log()))
    Assert.False(File.Exists(TempFile("ToXcapPreDrill.xml")))
    Assert.False(File.Exists(TempFile("OutHelixesPath.xml")))
  End Sub

  <Fact>
  Public Sub MissingEngineIsLoggedWithoutATimestamp()
    WriteJob(Part)
    Run(withEngine:=False)
    ' The line starts with the path itself, so no timestamp comes before it.
    Assert.StartsWith(".\VoluMillEngines.dll", Assert.Single(Log()))
  End Sub
End Class

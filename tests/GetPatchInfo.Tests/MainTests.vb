Imports System.IO
Imports System.Xml
Imports Xunit

' One class, so these tests never run in parallel: ExitCode and Console are process-wide.
Public Class MainTests : Implements IDisposable

   Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
   Private ReadOnly _out As New StringWriter()
   Private ReadOnly _console As TextWriter = Console.Out

   Public Sub New()
      Directory.CreateDirectory(_dir)
      Console.SetOut(_out)
      Environment.ExitCode = 0
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Console.SetOut(_console)
      Environment.ExitCode = 0
      Directory.Delete(_dir, True)
   End Sub

   '''<summary>Writes an 83+ image with no 0xFF bytes but the free tails given as (page, length)
   '''pairs, the search start at 0x29, and the pattern before and after it.</summary>
   Private Function _MakeRom(ByVal patternAt As Integer, ByVal ParamArray freeTails() As Integer) As String
      Dim rom(&H80000 - 1) As Byte
      For i As Integer = 0 To rom.Length - 1
         rom(i) = CByte(i Mod 251)
      Next
      For t As Integer = 0 To freeTails.Length - 1 Step 2
         For i As Integer = 1 To freeTails(t + 1)
            rom((freeTails(t) + 1) * &H4000 - i) = &HFF
         Next
      Next
      rom(&H29) = 0
      rom(&H2A) = 1
      ' A match before the start at 0x100 is not searched.
      Array.Copy(New Byte() {&HCB, &HBC, &H3E}, 0, rom, &H50, 3)
      Array.Copy(New Byte() {&HCB, &HBC, &H3E}, 0, rom, patternAt, 3)
      Dim romPath As String = Path.Combine(_dir, "83Plus.rom")
      File.WriteAllBytes(romPath, rom)
      Return romPath
   End Function

   Private Function _Run(ByVal romPath As String) As String()
      Dim args() As String = {romPath, Path.Combine(_dir, "prog.bin"), _
         Path.Combine(_dir, "patch.xml"), Path.Combine(_dir, "patch.org")}
      File.WriteAllBytes(args(1), New Byte(&H80 - 1) {})
      GetPatchInfo.Main.Main(args)
      Return args
   End Function

   <Fact>
   Public Sub WritesPatchAddressesAndOrgLine()
      Dim args() As String = _Run(_MakeRom(&H1234, 0, 16, &H1D, &H100, &H1C, &H300))

      Assert.Equal(0, Environment.ExitCode)
      Dim xml As New XmlDocument()
      xml.Load(args(2))
      Assert.Equal("00003FF0", xml.SelectSingleNode("/PatchInfo/Page0Address").InnerText)
      Assert.Equal("00077F00", xml.SelectSingleNode("/PatchInfo/PatchProgramAddress").InnerText)
      ' Page 0x1D holds the patch program, so the jump table goes on page 0x1C.
      Assert.Equal("00073D00", xml.SelectSingleNode("/PatchInfo/JumpTableAddress").InnerText)
      Assert.Equal("00001234", xml.SelectSingleNode("/PatchInfo/BCALLPatchAddress").InnerText)
      Assert.Equal(".org $7F00" & Environment.NewLine, File.ReadAllText(args(3)))
   End Sub

   <Fact>
   Public Sub ReportsErrorsWithUsageAndExitCode()
      GetPatchInfo.Main.Main(New String() {"83Plus.rom"})
      Assert.Equal(1, Environment.ExitCode)
      Assert.Contains("Usage: GetPatchInfo <ROM image> <patch BIN> <XML file> <ORG file>", _out.ToString())
      Assert.EndsWith("ERROR: Invalid number of arguments!", _out.ToString())

      ' The jump table finds no page but the patch program's.
      _Run(_MakeRom(&H1234, 0, 16, &H1D, &H100))
      Assert.Equal(3, Environment.ExitCode)
      Assert.EndsWith("ERROR: Not enough free space in ROM image!", _out.ToString())

      _Run(_MakeRom(&H4000, 0, 16, &H1D, &H100, &H1C, &H300))
      Assert.Equal(4, Environment.ExitCode)

      _Run(Path.Combine(_dir, "missing.rom"))
      Assert.Equal(2, Environment.ExitCode)
   End Sub
End Class

Imports System.IO
Imports System.Xml

'''<summary>Retrieves patch information from 83+ ROM image and outputs
'''important addresses to XML file and new .org address to text file.</summary>
Public Class Main

   '''<summary>Invalid number of arguments.</summary>
   Private Const _WRONG_NUM_ARGUMENTS As Integer = 1
   '''<summary>An unexpected error occurred.</summary>
   Private Const _UNKNOWN_EXCEPTION As Integer = 2
   '''<summary>Not enough free space in ROM image.</summary>
   Private Const _BLANK_SPACE_NOT_FOUND As Integer = 3
   '''<summary>Indicates that the pattern to patch was not found in ROM.</summary>
   Private Const _PATTERN_NOT_FOUND As Integer = 4

   '''<summary>The required number of arguments.</summary>
   Private Const _REQUIRED_ARGUMENTS As Integer = 4

   '''<summary>The size of each ROM image page.</summary>
   Private Const _PAGE_SIZE As Integer = &H4000
   '''<summary>The size of the 83+ ROM image.</summary>
   Private Const _IMAGE_SIZE As Integer = &H80000
   '''<summary>The size of the free block needed on Page 0 of the 83+ ROM image.</summary>
   Private Const _PAGE_0_BLOCK As Integer = 8
   '''<summary>The size of the Virtual Jump Table in the 83+ ROM image.</summary>
   Private Const _JUMP_TABLE_BLOCK As Integer = &HD5

   Public Shared Sub Main(ByVal args As String())
      If args.Length <> _REQUIRED_ARGUMENTS Then
         _DisplayUsage(_WRONG_NUM_ARGUMENTS, "Invalid number of arguments!")
         Return
      End If

      Try
         ' Read image file
         Dim isImgIn As New FileStream( _
            args(0), FileMode.Open, FileAccess.Read)
         ' 0x80000 bytes is 32 pages of 0x4000. A shorter file leaves the tail zero, which never
         ' counts as free space.
         Dim imgBuffer(_IMAGE_SIZE - 1) As Byte
         ' Searched in this order; the first page with enough trailing free space wins.
         Dim checkedPages() As Integer = _
             {&H1D, &H1C, &H1B, &H1A, &H19, &H18, 7, 6, 5, 4, 3, 2, 1, 0}
         Dim pattern() As Byte = {&HCB, &HBC, &H3E}
         Dim progInfo As New FileInfo(args(1))
         isImgIn.Read(imgBuffer, 0, _IMAGE_SIZE)
         isImgIn.Close()

         Dim patch0Addr As Integer = _FindBlankSpace( _
            imgBuffer, New Integer() {0}, _PAGE_0_BLOCK)
         Dim patchProgramAddr As Integer = _FindBlankSpace( _
            imgBuffer, checkedPages, Convert.ToInt32(progInfo.Length))
         ' Splits the absolute address into page and offset, e.g. 0x77F00 gives page 0x1D and
         ' offset 0x3F00.
         Dim newOrgAddr As Integer = patchProgramAddr
         Dim patchProgramPage As Integer
         While newOrgAddr >= _PAGE_SIZE
            newOrgAddr -= _PAGE_SIZE
            patchProgramPage += 1
         End While
         ' Prevent patch program page from being used.
         For i As Integer = 0 To checkedPages.Length - 1
            If checkedPages(i) = patchProgramPage Then
               ' _FindBlankSpace skips 0xFF entries, so the jump table cannot share the patch
               ' program's page.
               checkedPages(i) = 255
            End If
         Next i
         Dim jumpTableAddr As Integer = _FindBlankSpace( _
            imgBuffer, checkedPages, _JUMP_TABLE_BLOCK)
         ' Reads two bytes at 0x29 in machine byte order; the search then runs from that offset to
         ' the end of page 0.
         Dim hlPage As Integer = BitConverter.ToInt16(imgBuffer, &H29)
         ' Does not search pre-boot page.
         Dim bcallPatchAddr As Integer = _FindPattern( _
            imgBuffer, hlPage, _PAGE_SIZE - hlPage, pattern)

         ' Write output XML
         Dim xtw As New XmlTextWriter(args(2), System.Text.Encoding.ASCII)
         xtw.Formatting = Formatting.Indented
         xtw.WriteStartDocument(True)
         xtw.WriteStartElement("PatchInfo")
         xtw.WriteStartElement("Page0Address")
         xtw.WriteString(patch0Addr.ToString("X8"))
         xtw.WriteEndElement()
         xtw.WriteStartElement("PatchProgramAddress")
         xtw.WriteString(patchProgramAddr.ToString("X8"))
         xtw.WriteEndElement()
         xtw.WriteStartElement("JumpTableAddress")
         xtw.WriteString(jumpTableAddr.ToString("X8"))
         xtw.WriteEndElement()
         xtw.WriteStartElement("BCALLPatchAddress")
         xtw.WriteString(bcallPatchAddr.ToString("X8"))
         xtw.WriteEndElement()
         xtw.WriteEndElement()
         xtw.Close()

         ' Write new .org address to text file.
         ' This is equivalent to: "(patchProgramPage Xor 32) * 16384 + 32768 + patchProgramStartAddress"
         ' E.g., offset page 0 to page 32 to create the page 32-63 image.
         ' Then offset by 32768 to account for the image cap.
         Dim orgFile As New FileStream(args(3), FileMode.Create)
         ' The offset is below 0x4000, so Or adds 0x4000: offset 0x3F00 gives ".org $7F00".
         Dim orgString As String = ".org $" & _
             (newOrgAddr Or _PAGE_SIZE).ToString("X4") & Environment.NewLine
         orgFile.Write( _
            System.Text.Encoding.ASCII.GetBytes(orgString), _
            0, orgString.Length)
         orgFile.Close()

      Catch ex As GetInfoException
         ' GetInfoException keeps its own exit code; any other failure, file errors included, gets
         ' 2.
         _DisplayUsage(ex.ExitCode, ex.Message)
      Catch ex As Exception
         _DisplayUsage(_UNKNOWN_EXCEPTION, ex.Message)
      End Try
   End Sub

   Private Shared Sub _DisplayUsage(ByVal exitCode As Integer, ByVal msg As String)
      Console.WriteLine( _
          "GetPatchInfo " & My.Application.Info.Version.ToString(3))
      Console.WriteLine( _
          "-----------------------------------------------------------------")
      Console.WriteLine( _
          "Usage: GetPatchInfo <ROM image> <patch BIN> <XML file> <ORG file>")
      Console.WriteLine( _
          "Retrieves patch information from 83+ ROM image and outputs")
      Console.WriteLine( _
          "  important addresses to XML file and new .org address to text file.")
      Console.WriteLine()
      Console.WriteLine( _
          "Example: GetPatchInfo 83Plus.rom prog.bin patch.xml patch.org")
      Console.WriteLine()

      Console.Write( _
          "ERROR: " & msg)

      ' Setting ExitCode instead of exiting lets Main return normally; the process then exits with
      ' this code.
      Environment.ExitCode = exitCode
   End Sub

   ''' <summary>
   ''' Returns where the 0xFF run ending at the last byte of the first qualifying page begins; pages
   ''' given as 0xFF are skipped, and the run may exceed size.
   ''' </summary>
   Private Shared Function _FindBlankSpace(ByVal data() As Byte, _
      ByVal pages() As Integer, ByVal size As Integer) As Integer
      Dim blanks As Integer
      Dim currPage As Integer
      Dim i As Integer
      For currPage = 0 To pages.Length - 1
         If pages(currPage) <> &HFF Then
            blanks = 0
            i = _PAGE_SIZE - 1
            While data(pages(currPage) * _PAGE_SIZE + i) = &HFF
               blanks += 1
               i -= 1
            End While
            If blanks >= size Then
               Exit For
            End If
         End If
      Next currPage
      ' Reached with blanks below size only when no listed page had a long enough run.
      If (blanks < size) Then
         Throw New GetInfoException(_BLANK_SPACE_NOT_FOUND, _
            "Not enough free space in ROM image!")
      End If
      ' i + 1 is the offset of the first 0xFF byte; a 0x100-byte run on page 0x1D gives 0x77F00.
      Return (pages(currPage) * _PAGE_SIZE + i + 1)
   End Function

   '''<summary>Returns the location of the first occurrence of the pattern (as an absolute address).</summary>
   ''' <param name="data">The data to search in.</param>
   ''' <param name="startIndex">The first index to scan.</param>
   ''' <param name="count">The number of indexes to search.</param>
   ''' <param name="pattern">The pattern to search for.</param>
   Private Shared Function _FindPattern(ByVal data() As Byte, _
      ByVal startIndex As Integer, ByVal count As Integer, _
      ByVal pattern() As Byte) As Integer
      Dim matches As Integer
      ' data is the whole image, so indexes are absolute addresses.
      Dim patternStart As Integer = startIndex
      Dim i As Integer
      For i = startIndex To startIndex + count - 1
         If pattern.Length = matches Then
            Exit For
         End If
         ' A 0xFF pattern byte matches any data byte. On mismatch the match restarts one byte
         ' after the failed start.
         If data(i) = pattern(matches) OrElse _
             (pattern(matches) = &HFF) Then
            matches += 1
         Else
            i = patternStart
            matches = 0
            patternStart = i + 1
         End If
      Next
      ' A match that ends on the last byte also completes the pattern.
      If matches < pattern.Length Then
         Throw New GetInfoException(_PATTERN_NOT_FOUND, _
            "Pattern to patch was not found in ROM image!")
      End If
      Return patternStart
   End Function
End Class 'Main

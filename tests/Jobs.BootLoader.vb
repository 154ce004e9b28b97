' The job of the Boot Loader tab: programming an Intel hex file into the board.
Imports System.IO
Imports NEW_2K_RGB_SW

Partial Public Class Jobs

    ''' <summary>An Intel hex record with its checksum.</summary>
    Private Shared Function Record(ByVal type As Integer, ByVal address As Integer, ByVal data() As Byte) As String
        Dim bytes As New List(Of Byte) From {CByte(data.Length), CByte(address >> 8), CByte(address And &HFF), CByte(type)}
        bytes.AddRange(data)
        bytes.Add(CByte((256 - bytes.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
        Return ":" & String.Concat(bytes.Select(Function(b) b.ToString("X2")))
    End Function

    ''' <summary>Chooses the file in the Open dialog that Program shows, then waits for the end.</summary>
    Private Sub Program(ByVal name As String, ByVal lines() As String)
        Dim file As String = Path.Combine(Path.GetTempPath(), name & ".hex")
        System.IO.File.WriteAllLines(file, lines)
        S.ChoosePort()
        S.Ui(Sub() S.Field(Of TextBox)("Msgs").Text = "")
        S.FileToOpen = file
        Try
            S.Click("Program", 120)
        Finally
            S.FileToOpen = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub Step22_ProgramWritesEveryPageOfTheHexFileIntoTheBoard()
        Dim first() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i * 3)).ToArray()
        ' The second record runs over into the next page, with a 00 as that page's first byte.
        Dim second() As Byte = {&HDE, &HAD, &HBE, &HEF, &H0, &H1, &H2, &H3}
        Dim mark As Integer = S.BoardLineCount()
        ' The configuration bytes at 300000h (type 4 record 0030) lie outside the flash.
        Program("firmware", {Record(4, 0, {0, 0}), Record(0, &H100, first), Record(0, &H13C, second), Record(4, 0, {0, &H30}), Record(0, 0, {&H11, &H22}), Record(1, 0, {})})
        Dim flash As New Dictionary(Of Integer, Byte)
        For Each page As String In S.BoardLines(mark).Where(Function(l) l.StartsWith("Page "))
            Assert.EndsWith(" K", page)
            Dim address As Integer = Convert.ToInt32(page.Substring(5, 4), 16)
            Dim bytes() As String = page.Substring(11).Split(" "c)
            For i As Integer = 0 To 63
                flash(address + i) = Convert.ToByte(bytes(i), 16)
            Next
        Next
        Assert.Equal({&H100, &H140}, S.BoardLines(mark).Where(Function(l) l.StartsWith("Page ")).Select(Function(l) Convert.ToInt32(l.Substring(5, 4), 16)))
        For Each cell As KeyValuePair(Of Integer, Byte) In flash
            Dim expected As Byte = &HFF
            If cell.Key >= &H100 AndAlso cell.Key < &H110 Then expected = first(cell.Key - &H100)
            If cell.Key >= &H13C AndAlso cell.Key < &H144 Then expected = second(cell.Key - &H13C)
            Assert.Equal(expected, cell.Value)
        Next
        Assert.EndsWith("Finished." & vbCrLf, S.Text("Msgs"))
        Assert.Empty(S.TakeMessages())
    End Sub

    <Fact>
    Public Sub Step22_AHexLineNotStartingWithAColonGivesErrorLoadingAndSendsNoPage()
        Dim mark As Integer = S.BoardLineCount()
        Program("not-hex", {"0400000012345678", Record(1, 0, {})})
        Assert.Equal({"Error loading hex file"}, S.TakeMessages())
        Assert.Empty(S.BoardLines(mark))
        Assert.DoesNotContain("Finished.", S.Text("Msgs"))
    End Sub

End Class

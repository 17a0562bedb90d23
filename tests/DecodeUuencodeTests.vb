''' <summary>
''' Tests uuencode detection and decoding to disk. Each test gets its own temporary folder, which
''' Dispose deletes with all its contents. One shared block holds a data line, the backquote empty
''' line and the end line. It is reused after different begin lines to test file naming and where
''' output goes.
''' </summary>
Public Class DecodeUuencodeTests
    Implements IDisposable

    Private Const Block As String = "/2&D@9G)O;2!N;W)V85)O" & vbCrLf & "`" & vbCrLf & "end" & vbCrLf
    Private ReadOnly folder As String = Directory.CreateTempSubdirectory("norvaRo").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub IsUUEncodedFindsABlock()
        Assert.True(DecodeUuencode.IsUUEncoded("text" & vbCrLf & "begin 644 pic.bin" & vbCrLf & Block))
        ' A begin line with no end line after it does not count as a block.
        Assert.False(DecodeUuencode.IsUUEncoded("begin 644 pic.bin" & vbCrLf & "no end here" & vbCrLf))
    End Sub

    <Fact>
    Public Sub DecodeUUStringSavesEveryFileAndNumbersATakenName()
        ' An existing pic.bin forces a new name. The expected result adds a leading 1 and leaves
        ' the old file untouched.
        File.WriteAllText(Path.Combine(folder, "pic.bin"), "old")
        Dim uu As New DecodeUuencode()
        uu.FileFolder = folder
        uu.RawString = "begin 644 a.txt" & vbCrLf & Block & vbCrLf & "begin 644 pic.bin" & vbCrLf & Block
        uu.DecodeUUString()
        Assert.Equal("Hi from norvaRo", File.ReadAllText(Path.Combine(folder, "a.txt")))
        Assert.Equal("Hi from norvaRo", File.ReadAllText(Path.Combine(folder, "1pic.bin")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(folder, "pic.bin")))
        ' RelativeFileName reports the name of the last file written, here the renamed one.
        Assert.Equal("1pic.bin", uu.RelativeFileName)
    End Sub

    <Fact>
    Public Sub DecodeUUStringWritesToFullFileNameWhenNotSavingToFolder()
        Dim target As String = Path.Combine(folder, "chosen.dat")
        ' The target first holds longer content, so the exact match below shows the whole file is
        ' replaced, not only overwritten up to the new length.
        File.WriteAllText(target, "an older and longer file")
        Dim uu As New DecodeUuencode()
        uu.SaveToFolder = False
        uu.FullFileName = target
        uu.RawString = "begin 644 pic.bin" & vbCrLf & Block
        uu.DecodeUUString()
        Assert.Equal("Hi from norvaRo", File.ReadAllText(target))
        ' With SaveToFolder off, the name from the begin line is not used.
        Assert.False(File.Exists(Path.Combine(folder, "pic.bin")))
    End Sub

    <Fact>
    Public Sub DecodeToFileDecodesOneBlock()
        Dim target As String = Path.Combine(folder, "b.bin")
        ' DecodeToFile takes a single encoded line with no begin or end line and writes its bytes
        ' to the given path.
        Call New DecodeUuencode().DecodeToFile("'``'^_V%B8P``", target)
        Assert.Equal(New Byte() {0, 1, 254, 255, 97, 98, 99}, File.ReadAllBytes(target))
    End Sub

End Class

''' <summary>
''' Builds small FLV files byte by byte in a fresh temporary directory, writes a control file that
''' names them, and runs the program's entry point on it. Control lines come in groups separated by
''' blank lines: the first line of a group names the output and the rest name its inputs. Console
''' output and error go to StringWriters so that messages can be checked. Dispose deletes the
''' directory after each test.
''' </summary>
Public Class JoinTests
    Implements IDisposable
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly StdOut As New StringWriter()
    Private ReadOnly StdErr As New StringWriter()

    ' One tag and its 4-byte size: type, 24-bit data size, 24-bit timestamp, extended timestamp
    ' byte, 24-bit stream id 0, the data.
    Private Shared Function Tag(ByVal TagType As Byte, ByVal ts As UInt32, ByVal data() As Byte) As Byte()
        ' The data size and the trailing size field set only their low byte, so data must stay at
        ' or under 244 bytes. For example, ts &H1FFFFF0 gives the bytes FF FF F0 and an extended
        ' byte of 01.
        Dim bytTag() As Byte = New Byte() {TagType, 0, 0, CByte(data.Length), CByte((ts >> 16) And &HFF), CByte((ts >> 8) And &HFF), CByte(ts And &HFF), CByte(ts >> 24), 0, 0, 0}.Concat(data).ToArray
        Return bytTag.Concat(New Byte() {0, 0, 0, CByte(bytTag.Length)}).ToArray
    End Function

    Private Shared Function Flv(ByVal ParamArray tags()() As Byte) As Byte()
        ' This is the 9-byte FLV header (signature, version 1, flags, header length 9), then the
        ' zero size field that comes before the first tag.
        Return New Byte() {&H46, &H4C, &H56, &H1, &H5, 0, 0, 0, &H9, 0, 0, 0, 0}.Concat(tags.SelectMany(Function(t) t)).ToArray
    End Function

    Private Sub Save(ByVal Name As String, ByVal bytes() As Byte)
        File.WriteAllBytes(Path.Combine(Dir, Name), bytes)
    End Sub

    ' Runs the program on a control file whose lines name files in Dir.
    Private Sub Run(ByVal ParamArray lines() As String)
        Dim Control As String = Path.Combine(Dir, "control.txt")
        ' Blank lines stay blank because they separate groups; every other line becomes a full
        ' path in Dir.
        File.WriteAllLines(Control, lines.Select(Function(l) If(l = "", l, Path.Combine(Dir, l))))
        Console.SetOut(StdOut)
        Console.SetError(StdErr)
        Main.Main(New String() {Control})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub JoinShiftsLaterTimestampsAndEndsWithLastTagSize()
        Save("a.flv", Flv(Tag(18, 0, {1, 2}), Tag(9, 5000, {3})))
        Save("b.flv", Flv(Tag(8, 40, {4, 5, 6})))
        Run("out.flv", "a.flv", "b.flv")
        ' The third timestamp, 5040, is b's 40 shifted by a's last timestamp of 5000.
        Dim Expected() As Byte = Flv(Tag(18, 0, {1, 2}), Tag(9, 5000, {3}), Tag(8, 5040, {4, 5, 6}))
        Dim Actual() As Byte = File.ReadAllBytes(Path.Combine(Dir, "out.flv"))
        ' The 4 bytes at the join, before the second input's first tag, are that input's own first size field.
        Assert.Equal(Expected.Length, Actual.Length)
        ' Offset 42 is 13 header bytes plus 17 for the first tag plus 12 for the second, so
        ' Expected holds a's last size field at bytes 42 to 45.
        Assert.Equal(Expected.Take(42), Actual.Take(42))
        Assert.Equal(Expected.Skip(46), Actual.Skip(46))
    End Sub

    <Fact>
    Public Sub EmptyGroupWritesNothingAndLoneInputIsCopied()
        Save("a.flv", Flv(Tag(9, 7, {1})))
        Run("none.flv", "", "copy.flv", "a.flv")
        Assert.False(File.Exists(Path.Combine(Dir, "none.flv")))
        Assert.Equal(File.ReadAllBytes(Path.Combine(Dir, "a.flv")), File.ReadAllBytes(Path.Combine(Dir, "copy.flv")))
    End Sub

    <Fact>
    Public Sub MissingInputEndsTheRunWithAnError()
        Save("a.flv", Flv(Tag(9, 7, {1})))
        ' The missing second input stops the whole run, so the group after the blank line is never
        ' written, yet "Done." is still printed.
        Run("out.flv", "a.flv", "missing.flv", "", "later.flv", "a.flv")
        Assert.StartsWith("Error in joining flv movies", StdErr.ToString)
        Assert.Contains("missing.flv", StdErr.ToString)
        Assert.False(File.Exists(Path.Combine(Dir, "later.flv")))
        Assert.EndsWith("Done." & Environment.NewLine, StdOut.ToString)
    End Sub

    <Fact>
    Public Sub ReadTagCarriesTheOffsetIntoTheExtendedTimestampByte()
        Dim Output As New MemoryStream()
        Dim mov As New FLVmovie.Movie(New BinaryReader(New MemoryStream(Tag(9, &H1FFFFF0UI, {1, 2}))))
        ' &H1FFFFF0 plus &H20 is &H2000010, so the low 24 bits wrap to 000010 and the extended
        ' byte rises from 01 to 02. ReadTag returns this shifted timestamp.
        Assert.Equal(&H2000010UI, mov.ReadTag(&H20, New BinaryWriter(Output)))
        ' Only the 11-byte header and the 2 data bytes are written; the tag's trailing size field
        ' is not.
        Assert.Equal(Tag(9, &H2000010UI, {1, 2}).Take(13), Output.ToArray)
    End Sub
End Class

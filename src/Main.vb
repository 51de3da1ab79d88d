' Reads a control file named by the first argument, in which each group is an output name followed
' by input file names and then a blank line, and builds each output from its inputs. Groups of two
' or more inputs go to RunJoin, which writes a fresh header and then copies every input's tag
' stream through Movie, shifting timestamps so each file continues after the previous one. A
' single input is copied as is. Any exception stops all remaining groups and is reported on
' standard error.
Imports System.IO

Module Main

    Public Sub Main(ByVal CmdArgs() As String)
        Dim strmReader As StreamReader
        Dim strFiles() As String
        Try
            ' process control file
            strmReader = New StreamReader(CmdArgs(0))
            While Not strmReader.EndOfStream
                ' Idx starts at -1 so the first increment fills slot 0. After the loop Idx equals
                ' the number of non-blank names, because the blank entry that ends the loop is
                ' stored at slot Idx.
                Dim Idx As Integer = -1
                Dim Filename As String
                Dim Outfile As String = strmReader.ReadLine
                Do
                    Idx += 1
                    ' A blank line ends the group. At end of stream ReadLine gives Nothing, which
                    ' Trim turns into an empty string, so a last group without a trailing blank
                    ' line also ends.
                    Filename = Trim(strmReader.ReadLine)
                    ReDim Preserve strFiles(Idx)
                    strFiles(Idx) = Filename
                Loop While Len(Filename) <> 0
                System.Console.WriteLine()
                System.Console.WriteLine("Creating joined movie: " & Outfile)
                ' Names a.flv and b.flv followed by a blank give Idx 2 and three slots, and the
                ' ReDim drops the blank slot so RunJoin sees only the two names. With one name Idx
                ' is 1 and the ElseIf copies it. An immediate blank line leaves strFiles(0) empty,
                ' so nothing is written.
                If Idx > 1 Then
                    ' more than one file to concatenate
                    ReDim Preserve strFiles(Idx - 1)
                    RunJoin(Outfile, strFiles)

                ElseIf Len(strFiles(0)) > 0 Then
                    'only one file, just make a "copy"
                    My.Computer.FileSystem.CopyFile(strFiles(0), Outfile, True)
                End If
            End While
        Catch ex As Exception
            System.Console.WriteLine()
            System.Console.Error.WriteLine("Error in joining flv movies")
            System.Console.Error.WriteLine(ex.Message)

        Finally
            ' strmReader stays Nothing if opening failed, for example when no argument is given,
            ' so it is closed only when set.
            If Not IsNothing(strmReader) Then
                strmReader.Close()
            End If
        End Try
        System.Console.WriteLine()
        System.Console.WriteLine("Done.")

    End Sub
    Private Sub RunJoin(ByVal Outfile As String, ByVal Infiles() As String)

        Dim OutFH As New BinaryWriter(New FileStream(Outfile, FileMode.Create))
        With OutFH
            Dim mov As FLVmovie.Movie
            ' Nine-byte header written once at the start of the output. Each input's own header of
            ' the same length is skipped by the Seek below rather than copied.
            Dim bytHeader() As Byte = {&H46, &H4C, &H56, &H1, &H5, 0, 0, 0, &H9}
            ' tsOffset is added to every tag timestamp of the current input and starts at zero for
            ' the first file. Size holds the last four-byte value read, and ts2 holds the last
            ' adjusted timestamp.
            Dim tsOffset, Size, ts2 As UInt32
            Dim ii As Integer
            Dim curFileName As String
            Dim curInfile As BinaryReader
            'write header for the file
            .Write(bytHeader)

            For ii = 0 To Infiles.Length - 1
                ' process each movie
                curFileName = Infiles(ii)
                System.Console.Write("Processing : " & curFileName)
                curInfile = New BinaryReader(New FileStream(curFileName, FileMode.Open))
                System.Console.WriteLine("  [" & curInfile.BaseStream.Length & " bytes]")
                curInfile.BaseStream.Seek(9, SeekOrigin.Begin)
                mov = New FLVmovie.Movie(curInfile)
                ' Each pass copies one four-byte big-endian value and, if bytes remain, the tag
                ' after it. The input must therefore alternate these exactly until its end.
                Do While curInfile.BaseStream.Position < curInfile.BaseStream.Length
                    Size = mov.ReadBUint32
                    FLVmovie.Movie.Write32(OutFH, Size)
                    If curInfile.BaseStream.Position < curInfile.BaseStream.Length Then
                        ts2 = mov.ReadTag(tsOffset, OutFH)
                    Else
                        'This should convert the last "length"
                        'into the proper value
                        .Flush()
                        ' When the four-byte value was the last thing in the file, the output is
                        ' flushed and rewound over it. The next input's first value, or the
                        ' Write32 after the loop, is then written in its place.
                        .BaseStream.Seek(-4, SeekOrigin.Current)
                    End If
                Loop
                ' The last tag's adjusted timestamp becomes the offset for the next input. For
                ' example, if file A ends with a tag at 5000, a tag at 40 in file B is written at
                ' 5040.
                tsOffset = ts2
                curInfile.Close()

            Next
            ' Fills the four bytes left open by the final rewind with the last value read from the
            ' last input.
            FLVmovie.Movie.Write32(OutFH, Size)
            System.Console.WriteLine("Output completed..")
            System.Console.WriteLine("Wrote out " & .BaseStream.Length & " bytes")
            .Close()
        End With
    End Sub

End Module

' Reads big-endian integers from a binary reader and rewrites movie tags to a writer with their
' timestamps shifted. ReadTag parses one tag header and payload, adds an offset to its 32-bit
' timestamp, and writes the same layout back through Write8, Write24 and the shared Write32, which
' RunJoin also calls directly. The reader is held from construction, so reads continue from
' wherever its stream is positioned.
Imports System.IO
Namespace FLVmovie
Public Class Movie
    Private mFile As BinaryReader
    Public Sub New(ByVal reader As BinaryReader)
        mFile = reader
    End Sub
    Public Function rbyte() As UInt32
        Return mFile.ReadByte
    End Function

    ''' <summary>
    ''' Bytes are stored in reverse so that the first byte read is the most significant. For
    ''' example, 01 02 03 gives 66051 (hex 010203).
    ''' </summary>
    Public Function ReadBUInt24() As UInt32
        Dim data(2) As Byte
        data(2) = mFile.ReadByte
        data(1) = mFile.ReadByte
        data(0) = mFile.ReadByte
        Return CUInt(data(0)) Or CUInt(data(1)) << 8 Or CUInt(data(2)) << 16
    End Function
    Public Function ReadBUint32() As UInt32
        Dim data(3) As Byte
        data(3) = mFile.ReadByte
        data(2) = mFile.ReadByte
        data(1) = mFile.ReadByte
        data(0) = mFile.ReadByte
        Return CUInt(data(0)) Or CUInt(data(1)) << 8 Or CUInt(data(2)) << 16 Or CUInt(data(3)) << 24


    End Function
    Public Function ReadTag(ByVal offset As UInt32, ByVal bw As BinaryWriter) As UInt32
        Dim ts, ts2, tagType, ltsize, streamId As UInt32
        Dim data() As Byte
        tagType = rbyte()
        ltsize = ReadBUInt24()
        ts = ReadBUInt24()
        ' The fourth timestamp byte supplies bits 24 to 31 above the three lower bytes. For
        ' example, lower bytes giving 500 and a fourth byte of 1 give 16777716.
        ts2 = rbyte() << 24 Or ts
        streamId = ReadBUInt24()
        ' The payload length is the 24-bit size read above. ReadBytes returns fewer bytes if the
        ' stream ends first.
        data = mFile.ReadBytes(CInt(ltsize))

        'adjust the timestamp and write out the data
        ts2 += offset

        Write8(bw, tagType)
        Write24(bw, ltsize)
        Write24(bw, ts2)
        ' Write24 keeps only the low 24 bits of ts2, so the high byte is written separately after
        ' them, matching the read order.
        Write8(bw, ts2 >> 24)
        Write24(bw, streamId)
        bw.Write(data)
        Return ts2
    End Function
    ''' <summary>
    ''' Emits the low 24 bits, most significant first. Any higher bits are dropped.
    ''' </summary>
    Public Sub Write24(ByVal bw As BinaryWriter, ByVal data As UInt32)
        Dim BigEndian(2) As Byte
        BigEndian(2) = CByte(data And &HFF)
        BigEndian(1) = CByte((data >> 8) And &HFF)
        BigEndian(0) = CByte((data >> 16) And &HFF)
        bw.Write(BigEndian, 0, 3)
    End Sub
    Public Shared Sub Write32(ByVal bw As BinaryWriter, ByVal data As UInt32)
        Dim BigEndian(3) As Byte
        BigEndian(3) = CByte(data And &HFF)
        BigEndian(2) = CByte((data >> 8) And &HFF)
        BigEndian(1) = CByte((data >> 16) And &HFF)
        BigEndian(0) = CByte((data >> 24) And &HFF)
        bw.Write(BigEndian, 0, 4)
    End Sub
    ''' <summary>
    ''' CByte requires data to be between 0 and 255. Larger values raise an overflow exception.
    ''' </summary>
    Public Sub Write8(ByVal bw As BinaryWriter, ByVal data As UInt32)
        bw.Write(CByte(data))
    End Sub
End Class
End Namespace

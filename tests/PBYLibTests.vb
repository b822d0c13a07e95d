Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Public Class PBYLibTests
    ''' <summary>
    ''' Writes the bytes to a new temporary file and returns its path; each test deletes that file
    ''' once Load has read it.
    ''' </summary>
    Private Shared Function WriteLibFile(ByVal bytes() As Byte) As String
        Dim fileName As String = Path.GetTempFileName()
        File.WriteAllBytes(fileName, bytes)
        Return fileName
    End Function

    <Fact>
    Public Sub LoadReadsBackALibraryFile()
        ' BinaryFormatter serializes the whole object graph, so Load is expected to give back the
        ' name and both items in their order, each with its own IsFrame flag.
        Dim written As New PBYLib With {.LibName = "Gold frames"}
        written.Items = {New PBYLib.PBYLibItem With {.ItemDefaultName = "Gold", .IsFrame = True},
                         New PBYLib.PBYLibItem With {.ItemDefaultName = "Star", .IsFrame = False}}
        Dim st As New MemoryStream()
        Call New BinaryFormatter().Serialize(st, written)
        Dim fileName As String = WriteLibFile(st.ToArray())

        Dim read As New PBYLib
        read.Load(fileName)
        File.Delete(fileName)

        Assert.Equal("Gold frames", read.LibName)
        Assert.Equal(2, read.Items.Length)
        Assert.Equal("Gold", read.Items(0).ItemDefaultName)
        Assert.True(read.Items(0).IsFrame)
        Assert.Equal("Star", read.Items(1).ItemDefaultName)
        Assert.False(read.Items(1).IsFrame)
    End Sub

    <Fact>
    Public Sub LoadOfADamagedFileLeavesItemsEmpty()
        ' These bytes are not a serialized library, so Load must return without throwing, leaving
        ' Items as Nothing and LibName as an empty string.
        Dim fileName As String = WriteLibFile(System.Text.Encoding.ASCII.GetBytes("not a library"))

        Dim read As New PBYLib
        read.Load(fileName)
        File.Delete(fileName)

        Assert.Null(read.Items)
        Assert.Equal("", read.LibName)
    End Sub

    ''' <summary>
    ''' Serializable type unrelated to PBYLib whose OnDeserialized handler sets the shared Built
    ''' flag, letting the test see whether Load ever built one.
    ''' </summary>
    <Serializable()> Public Class OtherObject
        Public Shared Built As Boolean
        <OnDeserialized()> Private Sub Deserialized(ByVal context As StreamingContext)
            Built = True
        End Sub
    End Class

    <Fact>
    Public Sub LoadBuildsNoObjectOfAnotherType()
        Dim st As New MemoryStream()
        ' A valid BinaryFormatter stream of the wrong type: Load must neither build the
        ' OtherObject, so Built stays False, nor fill Items.
        Call New BinaryFormatter().Serialize(st, New OtherObject)
        Dim fileName As String = WriteLibFile(st.ToArray())

        Dim read As New PBYLib
        read.Load(fileName)
        File.Delete(fileName)

        Assert.False(OtherObject.Built)
        Assert.Null(read.Items)
    End Sub

    <Fact>
    Public Sub ReadAllBytesFromStreamDecodesAFrameLongerThanTheBuffer()
        ' A 30 x 20 BGRA frame is 2,400 bytes, well over buffer_size, so it takes several reads.
        Dim W As Integer = 30, H As Integer = 20
        Dim pixels(W * H * 4 - 1) As Byte
        For n As Integer = 0 To pixels.Length - 1
            ' n Mod 251 stays within 0 to 250, so CByte never overflows, and the pattern shifts
            ' against 256-byte boundaries: byte 251 holds 0 and byte 252 holds 1.
            pixels(n) = CByte(n Mod 251)
        Next
        Dim packed As New MemoryStream()
        ' leaveOpen True keeps packed usable after the compressor is disposed, which writes the
        ' last deflate block; Position is then rewound so the data is read from its start.
        Using deflate As New DeflateStream(packed, CompressionMode.Compress, True)
            deflate.Write(pixels, 0, pixels.Length)
        End Using
        packed.Position = 0

        ' Sized as LoadLibs sizes it: W x H x 4 bytes plus 1000 spare bytes.
        Dim data(W * H * 4 - 1 + PBYLib.buffer_size + PBYLib.buffer_size) As Byte
        ' The returned count must equal the raw frame length, and only that many leading bytes of
        ' data are compared.
        Dim count As Integer = PBYLib.ReadAllBytesFromStream(New DeflateStream(packed, CompressionMode.Decompress), data)

        Assert.Equal(pixels.Length, count)
        Assert.Equal(pixels, data.Take(pixels.Length).ToArray())
    End Sub
End Class

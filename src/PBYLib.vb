Imports System
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Serializable container whose whole object graph Load reads back; it holds a library name and its
''' items.
''' </summary>
<Serializable()> Public Class PBYLib
    Public LibName As String = ""

    ''' <summary>
    ''' Each item keeps its full image and its thumbnail as byte arrays with their own sizes, and a
    ''' name per language.
    ''' </summary>
    <Serializable()> Public Structure PBYLibItem
        Public ItemDefaultName As String
        Public Image() As Byte
        Public Width As Integer
        Public Height As Integer
        Public ThumbnailImage() As Byte
        Public ThumbnailWidth As Integer
        Public ThumbnailHeight As Integer
        Public IsFrame As Boolean
        Public CHTName As String
        Public CHSName As String
        Public frName As String
        Public koName As String
        Public jaName As String
        Public esName As String
    End Structure
    ''' <summary>
    ''' Stays Nothing until a Load succeeds, so callers must allow for an empty library.
    ''' </summary>
    Public Items() As PBYLibItem

    ' Load builds only the library's own types from a file; any other type stops the load.
    Private NotInheritable Class LibBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Types are matched on full name only, with the assembly name ignored; the array type
            ' is listed because Items is an array.
            For Each t As Type In New Type() {GetType(PBYLib), GetType(PBYLibItem), GetType(PBYLibItem())}
                If t.FullName = typeName Then Return t
            Next
            Throw New SerializationException("Unexpected type: " & typeName)
        End Function
    End Class

    ''' <summary>
    ''' A missing file, a failed open or a failed deserialize leaves Items and LibName as they were;
    ''' no error reaches the caller.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)
        Dim fle As New IO.FileInfo(FileName)
        Dim streamname As Stream
        If fle.Exists Then
            Try
                Dim formatter As IFormatter = New BinaryFormatter()
                formatter.Binder = New LibBinder()
                streamname = New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Try
                    Dim p As PBYLib = formatter.Deserialize(streamname)
                    ' The fields are copied from the deserialized instance, because Me itself
                    ' cannot be replaced.
                    Me.Items = p.Items
                    Me.LibName = p.LibName
                Catch ex As Exception
                End Try
                ' Still reached after a deserialize error, since the inner Catch swallows it.
                streamname.Close()
            Catch ex As Exception
            Finally
            End Try
        End If
    End Sub

    Public Const buffer_size As Integer = 500
    ''' <summary>
    ''' Fills buffer in reads of at most 500 bytes until Read returns 0. For a 1200-byte buffer the
    ''' requests are 500, 500, 200, then 0, which ends the loop. The result is less than the buffer
    ''' length if the stream ends first.
    ''' </summary>
    Shared Function ReadAllBytesFromStream(ByVal stream As Stream, ByVal buffer() As Byte) As Integer
        Dim offset As Integer = 0
        Dim totalBytesRead As Integer = 0
        While True
            Dim bytesRead As Integer = stream.Read(buffer, offset, Math.Min(buffer_size, buffer.Length - offset))
            If bytesRead = 0 Then
                Exit While
            End If
            offset += bytesRead
            totalBytesRead += bytesRead
        End While
        Return totalBytesRead
    End Function

End Class

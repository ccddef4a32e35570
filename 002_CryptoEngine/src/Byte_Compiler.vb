Namespace Byte_Compiler

    ''' <summary>
    ''' One tagged value of a compiled byte layout.
    ''' </summary>
    Public Class DataValue
        ''' <summary>
        ''' Any integer can be a tag; the layout stores it unchanged and gives it no meaning.
        ''' </summary>
        Public Property DataType As Integer
        Public Property Data As Byte()

        Public Sub New(ByVal DataType As Integer, ByVal Data As Byte())
            Me.DataType = DataType
            Me.Data = Data
        End Sub
    End Class

    ''' <summary>
    ''' Each value is written as its type (4 bytes), its length (4 bytes) and then its bytes.
    ''' </summary>
    Public Class ByteCompilerEngine

        ''' <summary>
        ''' BinaryWriter writes each Integer as 4 little-endian bytes; for example DataValue(5,
        ''' {1,2,3}) becomes 05 00 00 00 03 00 00 00 01 02 03, 11 bytes. An empty array gives an
        ''' empty result, and a value whose Data is Nothing throws at Length.
        ''' </summary>
        Public Shared Function CompileData(ByVal Values As DataValue()) As Byte()
            Using Stream As New IO.MemoryStream, Writer As New IO.BinaryWriter(Stream)
                For Each Value As DataValue In Values
                    Writer.Write(Value.DataType)
                    Writer.Write(Value.Data.Length)
                    Writer.Write(Value.Data)
                Next
                Writer.Flush()
                ' Flush pushes any buffered bytes into the stream before ToArray copies them out.
                Return Stream.ToArray
            End Using
        End Function

        ''' <summary>
        ''' Reads values back in the order they were written; Position always points at the next
        ''' header, and empty input gives an empty array.
        ''' </summary>
        Public Shared Function DecompileData(ByVal Data As Byte()) As DataValue()
            Dim Values As New List(Of DataValue)
            Dim Position As Integer = 0
            While Position < Data.Length
                ' Fewer than 8 bytes left cannot hold a type and a length, so the data was cut
                ' short.
                If Data.Length - Position < 8 Then Throw New FormatException("The data ends inside a value header!")
                Dim DataType As Integer = BitConverter.ToInt32(Data, Position)
                Dim Length As Integer = BitConverter.ToInt32(Data, Position + 4)
                Position += 8
                ' Comparing against the bytes remaining avoids overflowing Position + Length; a
                ' negative length, such as FF FF FF FF read as -1, is rejected too.
                If Length < 0 Or Length > Data.Length - Position Then Throw New FormatException("A value's length runs past the data!")
                ' A Length of 0 makes Bytes(-1), an empty array, so empty values round-trip.
                Dim Bytes(Length - 1) As Byte
                Array.Copy(Data, Position, Bytes, 0, Length)
                Values.Add(New DataValue(DataType, Bytes))
                Position += Length
            End While
            Return Values.ToArray
        End Function

    End Class

End Namespace

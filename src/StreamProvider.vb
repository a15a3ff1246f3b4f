''' <summary>
''' The TWAIN library writes each transferred page into the stream returned here.
''' </summary>
Public Class StreamProvider
    Implements Saraff.Twain.IStreamProvider

    Public Function GetStream() As IO.Stream Implements Saraff.Twain.IStreamProvider.GetStream
        Return New IO.MemoryStream
    End Function
End Class

' Stand-in for the LZMA SDK's SevenZip.Compression.LZMA.Decoder: the members HelpForm calls,
' with the decoding handed to SharpCompress's LzmaStream.
Imports System.IO
Imports SharpCompress.Compressors.LZMA

Namespace SevenZip.Compression.LZMA
    Public Class Decoder
        Private Properties As Byte()

        ''' <summary>
        ''' Takes the 5 property bytes of an .lzma header (lc/lp/pb and the dictionary size).
        ''' </summary>
        Public Sub SetDecoderProperties(ByVal properties As Byte())
            Me.Properties = properties
        End Sub

        ''' <summary>
        ''' Decodes inSize bytes of raw LZMA data from inStream into outStream. outSize -1 means
        ''' unknown: the data then ends with an end marker. Neither stream is closed; progress is
        ''' not reported (as in the SDK's decoder).
        ''' </summary>
        Public Sub Code(ByVal inStream As Stream, ByVal outStream As Stream, ByVal inSize As Long, ByVal outSize As Long, ByVal progress As ICodeProgress)
            ' Not disposed: LzmaStream would close inStream, which stays with the caller.
            Dim Lzma As New LzmaStream(Properties, inStream, inSize, outSize)
            Dim Buffer(32767) As Byte
            Do
                Dim Count As Integer = Lzma.Read(Buffer, 0, Buffer.Length)
                If Count <= 0 Then Exit Do
                outStream.Write(Buffer, 0, Count)
            Loop
        End Sub
    End Class
End Namespace

' Stand-in for the LZMA SDK's SevenZip.ICodeProgress: only the type, which Decoder.Code takes.
Namespace SevenZip
    Public Interface ICodeProgress
    End Interface
End Namespace

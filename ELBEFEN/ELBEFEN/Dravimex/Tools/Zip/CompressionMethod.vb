' Compression methods a zip entry may use, with their numeric codes.
Namespace ELBEFEN.Dravimex.Tools.Zip
Public Enum CompressionMethod
    Stored = 0
    Deflated = 8
    Deflate64 = 9
    BZip2 = 11
    WinZipAES = 99
End Enum
End Namespace

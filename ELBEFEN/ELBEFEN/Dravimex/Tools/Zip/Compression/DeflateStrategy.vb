' Strategies a deflate compressor can use: default, filtered or Huffman-only coding.
Namespace ELBEFEN.Dravimex.Tools.Zip.Compression
Public Enum DeflateStrategy
    [Default] = 0
    Filtered = 1
    HuffmanOnly = 2
End Enum
End Namespace

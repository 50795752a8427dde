Imports ELBEFEN.Dravimex.NZip

Namespace Install.Container
    ''' <summary>
    ''' The compression layer of install package entries: deflate, as NZip's own provider. It is
    ''' registered under this type's name, which packages store with each entry.
    ''' </summary>
    Public Class ComsCompressionStorageProvider
        Inherits CompressionStorageProvider

        Public Sub New()
        End Sub

        Protected Overrides ReadOnly Property IdentificationTypeName() As String
            Get
                Return NZipEntry.GetIdentificationTypeName(Me.GetType())
            End Get
        End Property

    End Class
End Namespace

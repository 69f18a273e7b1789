Public Class CryptoVar

#Region "Variabili"
    ''' <summary>
    ''' Changing either value leaves all previously encrypted settings undecryptable.
    ''' </summary>
    Public Shared passPhrase As String = "YOUR_PASSPHRASE"      ' can be any string
    Public Shared saltValue As String = "YOUR_SALT"        ' can be any string
#End Region


End Class

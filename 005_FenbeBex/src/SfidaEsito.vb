''' <summary>
''' Contiene il dettaglio dell'esito di una verifica svolta dal gestore di sfida
''' </summary>
Public Class SfidaEsito

#Region " Properties "

    ''' <summary>
    ''' Both scores start at zero because the constructor never sets them, so they stay zero until
    ''' assigned through the score properties.
    ''' </summary>
    Private m_CoppiaVincentePunteggio As Integer = 0
    Private m_CoppiaPerdentePunteggio As Integer = 0
    ''' <summary>
    ''' The two pair numbers are filled only by the constructor or the setters, and nothing checks
    ''' that they differ.
    ''' </summary>
    Private m_CoppiaVincenteNumero As Integer = 0
    Private m_CoppiaPerdenteNumero As Integer = 0

    ''' <summary>
    ''' The setter takes any integer, including a negative one, and nothing compares it with the
    ''' losing score.
    ''' </summary>
    Public Property CoppiaVincentePunteggio() As Integer
        Get
            Return m_CoppiaVincentePunteggio
        End Get
        Set(ByVal Value As Integer)
            m_CoppiaVincentePunteggio = Value
        End Set
    End Property

    Public Property CoppiaPerdentePunteggio() As Integer
        Get
            Return m_CoppiaPerdentePunteggio
        End Get
        Set(ByVal Value As Integer)
            m_CoppiaPerdentePunteggio = Value
        End Set
    End Property

    Public Property CoppiaVincenteNumero() As Integer
        Get
            Return m_CoppiaVincenteNumero
        End Get
        Set(ByVal Value As Integer)
            m_CoppiaVincenteNumero = Value
        End Set
    End Property

    Public Property CoppiaPerdenteNumero() As Integer
        Get
            Return m_CoppiaPerdenteNumero
        End Get
        Set(ByVal Value As Integer)
            m_CoppiaPerdenteNumero = Value
        End Set
    End Property

#End Region

#Region " INIT "

    ''' <summary>
    ''' The winning pair number comes first and the losing one second, so swapped arguments swap the
    ''' roles without any error.
    ''' </summary>
    Sub New(ByVal coppiaNum_Win As Integer, ByVal coppiaNum_Los As Integer)
        m_CoppiaVincenteNumero = coppiaNum_Win
        m_CoppiaPerdenteNumero = coppiaNum_Los
    End Sub

#End Region

End Class

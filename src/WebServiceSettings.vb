Imports System.Data.OleDb

''' <summary>
''' Holds the settings for reaching a web service: credentials, endpoint address, proxy details and
''' a timeout. Each value lives in a Public field that a property of the same meaning wraps, so a
''' write through either route is seen through both.
''' </summary>
Public Class WebServiceSettings

    ''' <summary>
    ''' The properties add no checks, so any value, including Nothing, is stored exactly as given.
    ''' </summary>
    Public _strUsername As String
    Public _strPassword As String
    Public _strDomain As String
    Public _strURL As String

    Public _strProxyURL As String
    ''' <summary>
    ''' The proxy port is kept as a String, so a caller that needs a number must convert it and
    ''' handle text that is not numeric.
    ''' </summary>
    Public _strProxyPort As String
    Public _strProxyUsername As String
    Public _strProxyPassword As String
    Public _strProxyDomain As String

    ''' <summary>
    ''' Defaults to 0 until set, and this class fixes no unit for it.
    ''' </summary>
    Public _intTimeout As Integer

    Public Property Username() As String
        Get
            Return _strUsername
        End Get
        Set(ByVal Value As String)
            _strUsername = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _strPassword
        End Get
        Set(ByVal Value As String)
            _strPassword = Value
        End Set
    End Property

    Public Property Domain() As String
        Get
            Return _strDomain
        End Get
        Set(ByVal Value As String)
            _strDomain = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return _strURL
        End Get
        Set(ByVal Value As String)
            _strURL = Value
        End Set
    End Property


    Public Property ProxyURL() As String
        Get
            Return _strProxyURL
        End Get
        Set(ByVal Value As String)
            _strProxyURL = Value
        End Set
    End Property
    Public Property ProxyPort() As String
        Get
            Return _strProxyPort
        End Get
        Set(ByVal Value As String)
            _strProxyPort = Value
        End Set
    End Property
    Public Property ProxyUsername() As String
        Get
            Return _strProxyUsername
        End Get
        Set(ByVal Value As String)
            _strProxyUsername = Value
        End Set
    End Property
    Public Property ProxyPassword() As String
        Get
            Return _strProxyPassword
        End Get
        Set(ByVal Value As String)
            _strProxyPassword = Value
        End Set
    End Property
    Public Property ProxyDomain() As String
        Get
            Return _strProxyDomain
        End Get
        Set(ByVal Value As String)
            _strProxyDomain = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Integer, including zero or negative values.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return _intTimeout
        End Get
        Set(ByVal Value As Integer)
            _intTimeout = Value
        End Set
    End Property

End Class

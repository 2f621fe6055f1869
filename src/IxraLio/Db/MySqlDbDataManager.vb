Imports System.Data.Common
Imports MySqlConnector

Namespace Global.IxraLio.Db

    ''' <summary>
    ''' DbDataManager on MariaDB or MySQL, through MySqlConnector. The constructor does not reach
    ''' the server. The provider name and the language code are taken as the callers pass them.
    ''' </summary>
    Public Class MySqlDbDataManager : Inherits DbDataManager

        Public Sub New(ByVal pDbConStr As String, ByVal pDbProviderName As String, ByVal pLanguageCode As Base.MessageProvider.LanguageCode)
            MyBase.New(pDbConStr)
        End Sub

        Protected Overrides ReadOnly Property Factory As DbProviderFactory
            Get
                Return MySqlConnectorFactory.Instance
            End Get
        End Property

    End Class

End Namespace

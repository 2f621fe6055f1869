Namespace Global.IxraLio.Base

    ''' <summary>
    ''' Languages of the stations.
    ''' </summary>
    Public Class MessageProvider

        Public Enum LanguageCode
            DE
            EN
        End Enum

    End Class

End Namespace

Namespace Global.IxraLio.Base

    ''' <summary>
    ''' Error of an operation, as text for the developer.
    ''' </summary>
    Public Class ErrInfo

        Public DevErrText As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal pDevErrText As String)
            DevErrText = pDevErrText
        End Sub

    End Class

End Namespace

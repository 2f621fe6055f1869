Namespace Global.IxraLio.Base

    ''' <summary>
    ''' Base of the managers: keeps the last error of the object.
    ''' </summary>
    Public Class BaseObject

        Private mError As New ErrInfo

        Public Sub _SetError(ByVal pError As ErrInfo)
            mError = If(pError, New ErrInfo)
        End Sub

        ''' <summary>
        ''' The last error; never Nothing. An empty DevErrText means no error.
        ''' </summary>
        Public Function _GetError() As ErrInfo
            Return mError
        End Function

    End Class

End Namespace

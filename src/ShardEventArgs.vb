''' <summary>
''' Contains the information for event ShardMessages.
''' </summary>
Public Class ShardEventArgs : Inherits EventArgs
    Private xMessage As String
#Region "Properties"
    ''' <summary>
    ''' Returns the message displayed on the events.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return xMessage
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' The message is fixed at construction; every handler reads the same text.
    ''' </summary>
    Public Sub New(ByVal Msg As String)
        Me.xMessage = Msg
    End Sub
#End Region
End Class

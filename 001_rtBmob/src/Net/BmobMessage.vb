Namespace Net
''' <summary>
''' Holds one message record: text, type, nickname and user identifiers.
''' </summary>
Public Class BmobMessage

    Property Message As String
    Property MsgType As Integer
    Property Nick As String
    Property UserID As String
    Property UsermsgID As Integer
End Class
End Namespace

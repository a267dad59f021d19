Namespace Net
''' <summary>
''' Holds one entry of BmobResults.results; ShowScore adds MsgType across all entries to get the
''' score.
''' </summary>
Public Class BmobMsgData
    Property Message As String
    Property MsgType As Integer
    Property Nick As String
    Property UserID As String
    Property createdAt As String
    Property objectId As String
    Property updatedAt As String

    Property UsermsgID As Integer
End Class
End Namespace

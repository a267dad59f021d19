''' <summary>
''' An empty public class that declares no members.
''' </summary>
Public Class BmobPlaceholder

End Class

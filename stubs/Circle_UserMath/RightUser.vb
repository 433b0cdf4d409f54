' Stand-in for Circle_UserMath.dll, the per-customer licence library that the program's maker issues
' and that can't be had here. It holds only the members that UserRightCheck.vb calls, and always refuses:
' it answers no challenge, names no program or customer, and hands back no adapter.
Public Class RightUser

    Public Function Ask(ByVal Request As String) As String
        Return ""
    End Function

    Public Function PrName(ByVal Question As String) As String
        Return ""
    End Function

    Public Function CustomerName() As String
        Return ""
    End Function

    Public Function MachineName() As String
        Return ""
    End Function

    Public Sub User(ByVal Question As String, ByRef Code1 As String, ByRef Code2 As String)
    End Sub

End Class

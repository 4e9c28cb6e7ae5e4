''' <summary>
''' Implements the host interface by creating a clsQuameVio and running its Main with the given
''' arguments, always returning 0.
''' </summary>
Public Class HighLevelDll
    Implements clsNorvivex3HighLevelDll

    Public Function Main(ByVal ConnectionString As String, ByVal iUId As Integer, ByVal sUserPasswordDll As String) As Object Implements clsNorvivex3HighLevelDll.Main
        Dim obj As New clsQuameVio
        obj.Main(ConnectionString, iUId, sUserPasswordDll)
        Return 0
    End Function

End Class

''' <summary>
''' Entry-point contract that takes a connection string, a user ID and a password string.
''' </summary>
Public Interface clsNorvivex3HighLevelDll

    Function Main(ByVal ConnectionString As String, ByVal iUID As Integer, ByVal sUserPasswordDll As String)

End Interface

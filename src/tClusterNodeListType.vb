''' <summary>
''' A node's connection string, with server and database named in errors.
''' </summary>
Public Structure tClusterNodeListType
	Public _sServer As String
	Public _sDatabase As String
	Public _sConnectionString As String
End Structure

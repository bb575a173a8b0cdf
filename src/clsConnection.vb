''' <summary>
''' Holds settings for a DB connection
''' </summary>
Public Class clsConnection
	Public Property ConnectionName As String = ""
	''' <summary>
	''' Defaults to MSAccess, so a connection built from just a name uses that type until
	''' DatabaseType is assigned.
	''' </summary>
	Public Property DatabaseType As DBProviders.clsDB.enumDBType = DBProviders.clsDB.enumDBType.MSAccess
	Public Property ServerAddress As String = ""
	Public Property DatabaseName As String = ""
	Public Property UserName As String = ""
	Public Property Password As String = ""

	''' <summary>
	''' Sets only the name; every other property keeps its initializer value.
	''' </summary>
	Public Sub New(_ConnectionName As String)
		ConnectionName = _ConnectionName
	End Sub


	''' <summary>
	''' Copies each argument into its matching property, replacing every initializer default.
	''' </summary>
	Public Sub New(_ConnectionName As String, _DatabaseType As DBProviders.clsDB.enumDBType, _ServerAddress As String, _
			   _DatabaseName As String, _UserName As String, _Password As String)
		ConnectionName = _ConnectionName
		DatabaseType = _DatabaseType
		ServerAddress = _ServerAddress
		DatabaseName = _DatabaseName
		UserName = _UserName
		Password = _Password
	End Sub

End Class

Imports MySql.Data.MySqlClient

''' <summary>
''' A connection of its own to one database of the clinic's server, with the credentials of
''' modCommon.myCon; closed when disposed.
''' </summary>
Public Class CsMaria
    Implements IDisposable

    Public ReadOnly Property Conn As MySqlConnection

    Public Sub New(database As String)
        Conn = modCommon.myCon.Clone()
        Conn.Open()
        Conn.ChangeDatabase(database)
    End Sub

    Public Function GetReader(sql As String) As MySqlDataReader
        Return New MySqlCommand(sql, Conn).ExecuteReader()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub
End Class

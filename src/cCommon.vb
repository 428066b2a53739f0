Imports System.Configuration
Imports MySql.Data.MySqlClient

''' <summary>
''' The database connection of a page: the connection string "tpsms" in Web.config.
''' </summary>
Public Class cCommon
    Public Conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tpsms")?.ConnectionString)

    ''' <summary>
    ''' Fills vdtResult with the rows of vstrSql, whose "?name" parameters take their values from hTbl.
    ''' The connection stays open for the caller to close.
    ''' </summary>
    Public Sub execReader(ByVal vstrSql As String, ByVal hTbl As Hashtable, ByVal vdtResult As DataTable)
        If Conn.State <> ConnectionState.Open Then Conn.Open()
        Dim cmd As New MySqlCommand(vstrSql, Conn)
        For Each param As DictionaryEntry In hTbl
            cmd.Parameters.AddWithValue(param.Key, param.Value)
        Next
        Call New MySqlDataAdapter(cmd).Fill(vdtResult)
    End Sub

    Public Sub CloseConn()
        Conn.Close()
    End Sub
End Class

#Region "Imports"

Imports System.Data.Common
Imports System.Data.SQLite
Imports System.IO
Imports System.Data.OleDb

#End Region
''' <summary>
''' The field cn holds the connection opened by Iniciar_Conexao. The single-argument RetDataReader
''' uses that field, so Iniciar_Conexao must run first.
''' </summary>
Public Class ClsDAL

#Region "Propriedades"

    Dim cn As SQLiteConnection

    Private constring As String = "Data Source=@filedb3;Version=3;" & SenhaSQLite()
    Private constringNSenha As String = "Data Source=@filedb3;Version=3;"

#End Region

#Region "Métodos"

    ''' <summary>
    ''' Atibuição do path do db(cfe) na connectionstring e inicialização(open) da conexão  
    ''' </summary>
    ''' <param name="strPathDb3">Path e Nome do arquivo cfe(Padrão - cfe.db3)</param>
    ''' <param name="iTipoConsString">Segregação de conexões com senha(False) e sem senha(True)</param>
    ''' <returns></returns>
    Public Function Iniciar_Conexao(ByVal strPathDb3 As String, Optional iTipoConsString As Integer = 0) As SQLiteConnection
        Try
            cn = New SQLiteConnection()
            ' 0 selects the connection string with a password. Any other value opens without one.
            If iTipoConsString = 0 Then
                cn.ConnectionString = constring.Replace("@filedb3", CaminhoSQLite(strPathDb3))
            Else
                cn.ConnectionString = constringNSenha.Replace("@filedb3", CaminhoSQLite(strPathDb3))
            End If
            cn.Open()
            Return cn
        Catch ex As SQLiteException
            ' Only SQLiteException becomes Nothing; other exceptions propagate. cn still
            ' references the unopened connection.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encerramento da conexão com o Banco(.db3)
    ''' </summary>
    ''' <param name="cn">Conexao ja aberta(iniciada) a ser encerrada</param>
    ''' <returns></returns>
    Public Function Fechar_Conexao(ByRef cn As SQLiteConnection) As Boolean
        Try
            ' A Nothing argument raises NullReferenceException, which is not caught here.
            cn.Close()
            Return True
        Catch ex As SQLiteException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Preenchimento do DataReader
    ''' </summary>
    ''' <param name="cSql">Query de execução ou Nome da SP a ser executada</param>
    ''' <returns></returns>
    Public Function RetDataReader(ByVal cSql As String) As SQLiteDataReader
        Dim cmd1 As SQLiteCommand
        Try
            ' Uses the shared cn field. The caller must close the returned reader. Returns Nothing
            ' on SQLiteException.
            cmd1 = New SQLiteCommand()
            cmd1.Connection = cn
            cmd1.CommandText = cSql
            cmd1.CommandType = CommandType.Text
            Return cmd1.ExecuteReader()
        Catch ex As SQLiteException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Preenchimento do DataReader de acordo com a conexão ja aberta do db 
    ''' </summary>
    ''' <param name="cSql">Query de execução ou Nome da SP a ser executada</param>
    ''' <param name="cn">Conexão ja aberta da base (Finbase - CFE)</param>
    ''' <returns></returns>
    Public Function RetDataReader(ByVal cSql As String, ByVal cn As SQLiteConnection) As SQLiteDataReader
        Dim cmd1 As SQLiteCommand
        Try
            cmd1 = New SQLiteCommand()
            cmd1.Connection = cn
            cmd1.CommandText = cSql
            cmd1.CommandType = CommandType.Text
            Return cmd1.ExecuteReader()
        Catch ex As SQLiteException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Retorna um DataTable com os dados de uma tabela de acordo com o comando Select infomado
    ''' </summary>
    ''' <param name="query">Query informada.</param>
    ''' <returns>Retorno de um DataTable com os dados de uma tabela de acordo com o comando Select</returns>
    Public Function ExecutaQueryDT(query As String, Optional strPathFile As String = "") As DataTable
        ' Opens its own connection with the password string on each call. Any error is logged with
        ' the query and returns Nothing.
        Dim dtReturn As New DataTable
        Try
            'Inicializa o nome do arquivo cfe.
            If strPathFile = "" Then
                'Define o nome padrão.
                strPathFile = "cfe.db3"
            End If
            ' Assigns AppPath itself, so the default startup folder also applies to later callers.
            If AppPath = "" Then AppPath = Application.StartupPath
            ' Adds exactly one trailing backslash. Example: "C:\PDV" plus "cfe.db3" gives
            ' "C:\PDV\cfe.db3".
            If (Not AppPath.EndsWith("\")) And (Not String.IsNullOrEmpty(AppPath)) Then AppPath = AppPath & "\"
            Using con As New SQLiteConnection(constring.Replace("@filedb3", CaminhoSQLite(AppPath & strPathFile)))
                Using cmd As New SQLiteCommand(query, con)
                    Using da As New SQLiteDataAdapter(cmd)
                        ' Fill opens the closed connection itself and closes it again afterwards.
                        da.Fill(dtReturn)
                        'Fecha a conexão com o banco.
                        Fechar_Conexao(con)
                        Return dtReturn
                    End Using
                End Using
            End Using
        Catch ex As Exception
            CriarLog("Erro ao executar query: " & query & "\\" & ex.StackTrace, "clsDAL", "ExecutaQueryDT", False, True, False)

            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Retorna um DataTable com os dados de uma tabela de acordo com o comando Select infomado
    ''' </summary>
    ''' <param name="query">Query informada.</param>
    ''' <returns>Retorno de um DataTable com os dados de uma tabela de acordo com o comando Select</returns>
    Public Function ExecutaQueryDT_MDB(query As String, Optional strPathFile As String = "") As DataTable
        Dim dtReturn As New DataTable
        Try
            'Inicializa o nome do arquivo cfe.
            If strPathFile = "" Then
                'Define o nome padrão.
                strPathFile = "fin.mdb"
            End If
            If AppPath = "" Then AppPath = Application.StartupPath
            If (Not AppPath.EndsWith("\")) And (Not String.IsNullOrEmpty(AppPath)) Then AppPath = AppPath & "\"

            ' The till's fin.mdb is opened as its plu.mdb is (clsPlugin.ValidaFuncaoNFCe).
            Using con As New SQLiteConnection("Data Source=" & CaminhoSQLite(AppPath & strPathFile) & ";Version=3;" & SenhaSQLite())
                con.Open()
                Using cmd As New SQLiteCommand(query, con)
                    Using da As New SQLiteDataAdapter(cmd)
                        da.Fill(dtReturn)

                        Return dtReturn
                    End Using
                End Using
            End Using
        Catch ex As Exception
            CriarLog("Erro ao executar query: " & query & "\\" & ex.StackTrace, "clsDAL", "ExecutaQueryDT", False, True, False)
            Return Nothing
        End Try
    End Function

    Public Function ExecuteSQL(ByVal cSql As String, Optional ByVal strPathDb3 As String = "",
                           Optional ByVal iTipoCS As Integer = 0) As Boolean
        Dim cmdSQL As SQLiteCommand = Nothing
        Dim xCN As SQLiteConnection = Nothing
        Try
            ' Here the backslash is always added and AppPath is not defaulted. Example: "C:\PDV"
            ' gives "C:\PDV\cfe.db3".
            If strPathDb3 = "" Then strPathDb3 = AppPath & "\cfe.db3"
            ' This also replaces the shared cn field. If it returns Nothing, ExecuteNonQuery
            ' throws and the method returns False.
            xCN = Iniciar_Conexao(strPathDb3, iTipoCS)

            cmdSQL = New SQLiteCommand()
            cmdSQL.Connection = xCN
            cmdSQL.CommandText = cSql
            cmdSQL.CommandType = CommandType.Text

            ' True does not depend on the number of rows affected. Any error returns False without
            ' logging.
            cmdSQL.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Return False
        Finally
            If cmdSQL IsNot Nothing Then cmdSQL.Dispose()
            If xCN IsNot Nothing Then xCN.Dispose()
        End Try
    End Function

    Public Shared Function DeserializeJSon(Of T)(ByVal jsonData As String) As T
        Try
            ' Uses DataContractJsonSerializer, not Newtonsoft. For DataContract types only
            ' DataMember members are read. Input is decoded as UTF-8.
            Dim ser As New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(T))
            Dim mStream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(jsonData))
            Return ser.ReadObject(mStream)


        Catch ex As Exception
            ' Rethrows with the stack trace intact.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Validacao da existência de tabelas no banco
    ''' </summary>
    ''' <param name="nomeTabela">Nome da tabela(SQLite) pesquisada</param>
    ''' <param name="strPathFile">Path da base de dados(arquivo) que será pesquisada a tabela</param>
    ''' <returns>Existência da tabela informada</returns>
    Public Function TabelaExiste(ByVal nomeTabela As String, Optional ByVal strPathFile As String = "") As Boolean
        Try
            ' The table name is bound as a parameter. "=" compares case-sensitively, so "Produtos"
            ' does not match a table named "produtos".
            Dim sql As String = "SELECT name FROM sqlite_master WHERE type = 'table' AND name = @nomeTabela"

            'Inicializa o nome do arquivo cfe(banco de dados).
            If strPathFile = "" Then
                'Define o nome padrão.
                strPathFile = "cfe.db3"
            End If

            ' AppPath is used as it stands here and is not defaulted to the startup folder.
            Using con As New SQLiteConnection(constring.Replace("@filedb3", CaminhoSQLite(AppPath & "\" & strPathFile)))
                Using cmd As New SQLiteCommand(sql, con)
                    cmd.Parameters.AddWithValue("@nomeTabela", nomeTabela)
                    con.Open()
                    Dim dr As SQLiteDataReader = cmd.ExecuteReader()
                    ' Any returned row means the table exists.
                    If dr.Read() Then
                        If con.State = ConnectionState.Open Then
                            con.Close()
                            con.Dispose()
                        End If
                        Return True
                    Else
                        If con.State = ConnectionState.Open Then
                            con.Close()
                            con.Dispose()
                        End If
                        Return False
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Errors reach the caller, unlike ExecutaQueryDT, which returns Nothing.
            Throw
        End Try
    End Function

#End Region

End Class

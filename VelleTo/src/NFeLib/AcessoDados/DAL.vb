Imports System.Data.SQLite

Namespace NFeLib.AcessoDados
    ''' <summary>
    ''' Access to the NF-e configuration base (SefazUFs, SefazWSUrls, SefazXmlWsdl, ConfigGeral), a
    ''' SQLite file beside the program (ArquivoBanco, default AppPath\nfe.db3).
    ''' </summary>
    Public Module DAL

        Public Property ArquivoBanco As String = ""

        Private Function Conexao() As SQLiteConnection
            Dim arquivo As String = ArquivoBanco
            If arquivo = "" Then arquivo = mdlGeral.AppPath & "\nfe.db3"
            Dim cn As New SQLiteConnection("Data Source=" & CaminhoSQLite(arquivo) & ";Version=3;")
            cn.Open()
            Return cn
        End Function

        Public Function ObjectCommand(sql As String) As IDbCommand
            Return New SQLiteCommand(sql)
        End Function

        Public Function ObjectParameter(nome As String, valor As Object) As IDbDataParameter
            Return New SQLiteParameter(nome, If(valor, DBNull.Value))
        End Function

        Public Function ExecuteNonQuery(cmd As IDbCommand) As Integer
            Using cn = Conexao()
                cmd.Connection = cn
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(cmd As IDbCommand) As Object
            Using cn = Conexao()
                cmd.Connection = cn
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The reader closes its connection when it is disposed.
        ''' </summary>
        Public Function GetDataReader(cmd As IDbCommand) As IDataReader
            cmd.Connection = Conexao()
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

    End Module

    ''' <summary>
    ''' Builds the insert, update, delete and max commands of an entity: the table is the class
    ''' name and the columns come from Field.GetFields; the primary key marks the row.
    ''' </summary>
    Public Class CommandSql

        Private Shared Function Tabela(Of T)(objectType As T) As String
            Return objectType.GetType().Name
        End Function

        Public Shared Function Insert(Of T)(objectType As T) As IDbCommand
            Dim campos = Field.GetFields(objectType).Where(Function(f) Not f.IsPrimaryKey).ToList()
            Dim cmd = DAL.ObjectCommand("Insert Into " & Tabela(objectType) & " (" & String.Join(",", campos.Select(Function(f) f.FieldName)) &
                                        ") Values (" & String.Join(",", campos.Select(Function(f) "@" & f.FieldName)) & ")")
            For Each f In campos
                cmd.Parameters.Add(DAL.ObjectParameter("@" & f.FieldName, f.FieldValue))
            Next
            Return cmd
        End Function

        Public Shared Function Update(Of T)(objectType As T) As IDbCommand
            Dim campos = Field.GetFields(objectType)
            Dim cmd = DAL.ObjectCommand("Update " & Tabela(objectType) & " Set " &
                                        String.Join(",", campos.Where(Function(f) Not f.IsPrimaryKey).Select(Function(f) f.FieldName & "=@" & f.FieldName)) &
                                        Chave(campos))
            For Each f In campos
                cmd.Parameters.Add(DAL.ObjectParameter("@" & f.FieldName, f.FieldValue))
            Next
            Return cmd
        End Function

        Public Shared Function Delete(Of T)(objectType As T) As IDbCommand
            Dim campos = Field.GetFields(objectType)
            Dim cmd = DAL.ObjectCommand("Delete From " & Tabela(objectType) & Chave(campos))
            For Each f In campos.Where(Function(c) c.IsPrimaryKey)
                cmd.Parameters.Add(DAL.ObjectParameter("@" & f.FieldName, f.FieldValue))
            Next
            Return cmd
        End Function

        Public Shared Function MaxValue(Of T)(objectType As T, field As String) As IDbCommand
            Return DAL.ObjectCommand("Select Max(" & field & ") From " & Tabela(objectType))
        End Function

        Private Shared Function Chave(campos As List(Of Field)) As String
            Dim pk = campos.Where(Function(f) f.IsPrimaryKey).Select(Function(f) f.FieldName & "=@" & f.FieldName).ToList()
            If pk.Count = 0 Then Return ""
            Return " Where " & String.Join(" And ", pk)
        End Function
    End Class
End Namespace

' Maps the state table, which pairs each state with a SefazAut and a SefazCont code. It also
' provides queries to list state codes, list all rows and delete one row by Id. ConfigServWeb
' joins this table to pick the authorizer for a state.
#Region "Imports"

Imports VelleTo.NFeLib.AcessoDados
Imports System.Text
Imports System.Data.SQLite

#End Region

Namespace NFeLib.Classes
Public Class SefazUFs
    Inherits DataCommand

#Region "Properties"
    <Field(IsPrimaryKey:=True)>
    Public Property Id As Long
    Public Property UF As String
    Public Property Nome As String
    Public Property CodUF As String
    Public Property SefazAut As String
    Public Property SefazCont As String

#End Region

#Region "Methods Publics"

    ''' <summary>
    ''' Retorna as Siglas do Estados
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function Siglas() As List(Of String)
        Dim sql As New StringBuilder
        sql.Append("Select ")
        sql.Append("UF ")
        sql.Append("From SefazUFs  ")
        ' The row with UF 'AN' is left out of the returned codes.
        sql.Append("Where UF <> 'AN' ")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        Dim listaSiglas = New List(Of String)
        Using dr = DAL.GetDataReader(cmd)
            If Not dr Is Nothing Then
                While dr.Read
                    ' Reads the only selected column by position as a string.
                    listaSiglas.Add(dr.GetString(0))
                End While
            End If
        End Using
        Return listaSiglas
    End Function
    ''' <summary>
    ''' Busca a Lista de SefazUFs
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ListaUFs() As List(Of SefazUFs)
        Dim sql As New StringBuilder
        sql.Append("Select ")
        sql.Append("UF,Nome,CodUF,")
        ' The column order differs from the property order, which does not matter because mapping
        ' goes by name.
        sql.Append("SefazAut,SefazCont,Id  ")
        sql.Append("From SefazUFs  ")
        Return ListT(Of SefazUFs)(DAL.ObjectCommand(sql.ToString))
    End Function
    ''' <summary>
    ''' Deletar um Servico
    ''' </summary>
    ''' <param name="id"></param>
    Public Shared Sub Delete(id As Int64)
        Dim sql As New StringBuilder
        sql.Append("Delete From SefazUFs ")
        sql.Append("Where Id = @id ")
        Dim cmd = DAL.ObjectCommand(sql.ToString)
        cmd.Parameters.Add(DAL.ObjectParameter("@id", id))
        ' Removes the row by Id through a parameterized statement rather than the CommandSql-based
        ' Delete of DataCommand.
        DAL.ExecuteNonQuery(cmd)
    End Sub

#End Region

End Class
End Namespace

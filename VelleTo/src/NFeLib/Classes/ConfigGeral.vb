' Maps the general configuration row and loads it through DataCommand.Find.
#Region "Imports"

Imports System.Text
Imports System.Data.SQLite
Imports VelleTo.NFeLib.AcessoDados


#End Region

Namespace NFeLib.Classes
Public Class ConfigGeral
    Inherits DataCommand

#Region "Properties"
    <Field(IsPrimaryKey:=True)>
    Public Property Id As Long
    Public Property TpAmb As String
    Public Property TimeoutWS As Int32
    Public Property IWebService As String
    Public Property TipoEmissao As String

#End Region

#Region "Methods Publics"

    ''' <summary>
    ''' Busca a Lista de Configuracao para uma 
    ''' Configuração Geral
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function Find() As ConfigGeral
        Dim sql As New StringBuilder
        sql.Append("Select ")
        ' The column names equal the property names, which the reflection mapping requires.
        sql.Append("Id,TpAmb,TimeoutWS,IWebService,TipoEmissao ")
        ' No filter is applied, so with several rows only the first row read is kept, and with
        ' none the result is Nothing.
        sql.Append("From ConfigGeral  ")
        Return DataCommand.Find(Of ConfigGeral)(DAL.ObjectCommand(sql.ToString))
    End Function


#End Region
End Class
End Namespace

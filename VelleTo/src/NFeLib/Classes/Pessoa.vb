' Holds the person data shared by the derived classes, with Field attributes linking most
' properties to their NFe tags.
#Region "Imports"

Imports VelleTo.NFeLib.AcessoDados

#End Region

Namespace NFeLib.Classes
Public Class Pessoa

#Region "Properties"

    ''' <summary>
    ''' Marked as primary key, and GetFields names it after the property because FieldName is left
    ''' empty.
    ''' </summary>
    <Field(IsPrimaryKey:=True)>
    Public Property CodPessoa As Integer
    <Field(FieldNFe:="xNome")>
    Public Property Nome As String
    <Field(FieldNFe:="CNPJ")>
    Public Property CnpjCpf As String
    <Field(FieldNFe:="IE")>
    Public Property IE As String
    <Field(FieldNFe:="cMun")>
    Public Property CodCidade As Integer
    <Field(FieldNFe:="xBairro")>
    Public Property Bairro As String
    <Field(FieldNFe:="xLgr")>
    Public Property Endereco As String
    <Field(FieldNFe:="nro")>
    Public Property NumCasa As String
    <Field(FieldNFe:="UF")>
    Public Property UF As String
    <Field(FieldNFe:="CEP")>
    Public Property CEP As String
    <Field(FieldNFe:="fone")>
    Public Property TelFixo As String
    <Field(FieldNFe:="cPais")>
    Public Property CodPais As Integer
    <Field(FieldNFe:="xPais")>
    Public Property NomePais As String
    <Field(FieldNFe:="xMun")>
    Public Property NomeCidade As String
    ''' <summary>
    ''' NotFieldTable keeps this property and RegimeTrib out of GetFields, so they are not treated
    ''' as table columns.
    ''' </summary>
    <Field(NotFieldTable:=True)>
    Public Property CodUf As Integer
    <Field(NotFieldTable:=True)>
    Public Property RegimeTrib As Integer
    ''' <summary>
    ''' Without an attribute, GetFields still includes Email under its property name, with no NFe
    ''' tag.
    ''' </summary>
    Public Property Email As String

#End Region

End Class
End Namespace

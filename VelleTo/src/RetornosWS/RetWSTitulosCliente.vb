' One customer title record as the service returns it. It holds document identifiers, dates as
' text, money amounts as Double, and the juros and multa parameters that go with the title.
' Nothing here computes one field from another, so any consistency among them is up to the code
' that fills them.
Imports System.Runtime.Serialization
Imports System.Windows.Forms


Namespace RetornosWS
<DataContract()>
Public Class retWSTitulosCliente

    <DataMember()>
    Public marcado As Integer

    <DataMember()>
    Public fn1_doc As String

    <DataMember()>
    Public fn1_tipo As String

    <DataMember()>
    Public fn1_parc As Integer

    <DataMember()>
    Public fn1_empresa As Integer

    ''' <summary>
    ''' fn1_emissao, fn1_venc and fn1_vencreal are plain strings in whatever format the service
    ''' sends; nothing in this class parses them.
    ''' </summary>
    <DataMember()>
    Public fn1_emissao As String

    <DataMember()>
    Public fn1_venc As String

    <DataMember()>
    Public fn1_vencreal As String

    ''' <summary>
    ''' bruto, descontos, acrescimos and liquido are independent fields, and no member derives
    ''' liquido from the other three.
    ''' </summary>
    <DataMember()>
    Public bruto As Double

    <DataMember()>
    Public descontos As Double

    <DataMember()>
    Public acrescimos As Double

    <DataMember()>
    Public liquido As Double

    <DataMember()>
    Public fn1_num As String

    <DataMember()>
    Public vencido As String

    <DataMember()>
    Public taxa As Double

    <DataMember()>
    Public vMulta As Double

    <DataMember()>
    Public num_titulo As String

    <DataMember()>
    Public tes_num As String

    <DataMember()>
    Public tes_carteira As String

    <DataMember()>
    Public fa7_num As String

    <DataMember()>
    Public pv1_cod As String

    ''' <summary>
    ''' PAR_VlrJuros and PAR_VlrMulta are strings, while PAR_Juros, PAR_Multa, the two Tipo settings
    ''' and PAR_Carencia are Integers, so each needs its own conversion.
    ''' </summary>
    <DataMember()>
    Public PAR_VlrJuros As String

    <DataMember()>
    Public retorno As Integer

    <DataMember()>
    Public PAR_VlrMulta As String

    <DataMember()>
    Public PAR_Juros As Integer

    <DataMember()>
    Public PAR_Multa As Integer

    <DataMember()>
    Public PAR_TipoJuros As Integer

    <DataMember()>
    Public PAR_TipoMulta As Integer

    <DataMember()>
    Public PAR_Carencia As Integer

    <DataMember()>
    Public tipotitulo As Integer

    <DataMember()>
    Public fn1_hist As String

    ''' <summary>
    ''' cg6_cod is Long, wider than the Integer codes around it, so copying it into an Integer can
    ''' overflow.
    ''' </summary>
    <DataMember()>
    Public cg6_cod As Long

    <DataMember()>
    Public fnb_cod As String

    <DataMember()>
    Public cc_cod As Integer

    <DataMember()>
    Public fn1_clfluxo As String


    <DataMember()>
    Public cg1_contato As Integer


    <DataMember()>
    Public descricaoTipoTitulo As String

End Class
End Namespace

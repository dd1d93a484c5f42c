' Serializable record of a block or restriction, holding a code, a description, a timestamp, a
' TipoBloqueioEnum kind and a day count for warnings. Each value sits in a private field behind a
' property marked DataMember, so all five go through the data contract serializer.
Imports System.Runtime.Serialization

<DataContract()>
Public Class RestricoesDto

    Private _cod_block As Integer
    Private _desc_block As String
    ''' <summary>
    ''' Left unset, it keeps DateTime.MinValue, and that value is serialized.
    ''' </summary>
    Private _datahora As DateTime
    Private _bloqueio As TipoBloqueioEnum
    Private _dias_aviso As Integer

    ''' <summary>
    ''' Only the properties carry DataMember, so the property names, not the underscore field names,
    ''' become the serialized member names.
    ''' </summary>
    <DataMember()>
    Public Property cod_block() As Integer
        Get
            Return _cod_block
        End Get
        Set(ByVal value As Integer)
            _cod_block = value
        End Set
    End Property

    <DataMember()>
    Public Property desc_block() As String
        Get
            Return _desc_block
        End Get
        Set(ByVal value As String)
            _desc_block = value
        End Set
    End Property

    <DataMember()>
    Public Property datahora() As DateTime
        Get
            Return _datahora
        End Get
        Set(ByVal value As DateTime)
            _datahora = value
        End Set
    End Property

    <DataMember()>
    Public Property bloqueio() As TipoBloqueioEnum
        Get
            Return _bloqueio
        End Get
        Set(ByVal value As TipoBloqueioEnum)
            _bloqueio = value
        End Set
    End Property

    <DataMember()>
    Public Property dias_aviso() As Integer
        Get
            Return _dias_aviso
        End Get
        Set(ByVal value As Integer)
            _dias_aviso = value
        End Set
    End Property

End Class

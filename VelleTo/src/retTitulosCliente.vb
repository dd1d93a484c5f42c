' Carries the payment value chosen in the titles dialog, as a data contract.
Imports System.Runtime.Serialization

<DataContract>
Public Class retTitulosCliente
    <DataMember()>
    Public Property vlrPagamento As Double


End Class

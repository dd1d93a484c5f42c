' Holds an order's header as plain text fields for the network, the store, the customer and the
' order itself, grouped by name prefix. Every property is an auto-implemented String with no
' validation or conversion, so dates, counts, flags and money amounts all stay as text and are
' Nothing until set. DadosPeidido creates one instance per order through its header initializer
' and keeps it beside the item and payment lists.
Namespace SM
Public Class DadosHeader


    Public Property rede_id As String
    Public Property rede_nome As String

    Public Property loja_id As String
    Public Property loja_cnpj As String
    Public Property loja_nome As String
    Public Property loja_endereco As String
    Public Property loja_endereco_numero As String
    Public Property loja_endereco_bairro As String
    Public Property loja_endereco_cidade As String
    Public Property loja_endereco_estado As String
    Public Property loja_endereco_estado_nome As String
    Public Property loja_endereco_cep As String

    ''' <summary>
    ''' Customer fields come in a general form (cliente_nome, cliente_email, cliente_cpf_cnpj) and a
    ''' pf_ form; these are independent properties, and nothing here copies one into the other.
    ''' </summary>
    Public Property cliente_id As String
    Public Property cliente_tipo As String
    Public Property cliente_nome As String
    Public Property cliente_email As String
    Public Property cliente_cpf_cnpj As String
    Public Property cliente_rg_ie As String
    Public Property cliente_publicidade_sms As String
    Public Property cliente_publicidade_email As String
    Public Property cliente_pf_nome As String
    Public Property cliente_pf_email As String
    Public Property cliente_pf_cpf As String
    Public Property cliente_pf_rg As String
    Public Property cliente_pf_nascimento As String
    Public Property cliente_pf_sexo As String
    Public Property cliente_telefone_celular As String
    Public Property cliente_endereco_id As String
    Public Property cliente_endereco As String
    Public Property cliente_endereco_numero As String
    Public Property cliente_endereco_bairro As String
    Public Property cliente_endereco_cidade As String
    Public Property cliente_endereco_estado As String
    Public Property cliente_endereco_estado_nome As String
    Public Property cliente_endereco_cep As String

    Public Property pedido_codigo As String
    Public Property pedido_codigo_loja As String
    Public Property pedido_data As String
    Public Property pedido_hora As String
    ''' <summary>
    ''' The ISO timestamp is held apart from pedido_data and pedido_hora; this class does not derive
    ''' either from the other, so whoever fills it must keep them consistent.
    ''' </summary>
    Public Property pedido_data_hora_iso As String
    Public Property pedido_agendamento_inicio_data As String
    Public Property pedido_agendamento_inicio_hora As String
    Public Property pedido_agendamento_fim_data As String
    Public Property pedido_agendamento_fim_hora As String
    Public Property pedido_tipo As String
    Public Property pedido_retirada As String
    Public Property pedido_entrega As String
    Public Property pedido_cpf_cnpj_na_nota As String
    Public Property pedido_status As String
    Public Property pedido_status_descricao As String
    ''' <summary>
    ''' Counts are text, with no link in this class to the lengths of DadosPeidido.items or pgtos.
    ''' </summary>
    Public Property pedido_item_qtd As String
    Public Property pedido_pgto_qtd As String
    Public Property pedido_online As String

    Public Property pedido_forma_pagamento_cod As String
    Public Property pedido_forma_pagamento As String


    ''' <summary>
    ''' Coupon fields are text too, including the percentage and the fixed-value discounts.
    ''' </summary>
    Public Property pedido_cupom_taxa As String
    Public Property pedido_cupom_desconto As String
    Public Property pedido_cupom_brinde As String
    Public Property pedido_cupom_beneficio_tx_servico As String
    Public Property pedido_cupom_beneficio_tx_entrega As String
    Public Property pedido_cupom_beneficio_tx_retirada As String
    Public Property pedido_cupom_beneficio_desconto_perc As String
    Public Property pedido_cupom_beneficio_desconto_valor As String
    Public Property pedido_cupom_beneficio_brinde As String

    ''' <summary>
    ''' Amounts are strings, so any arithmetic needs parsing by the caller; pedido_total_corrigido
    ''' is not computed here from pedido_total or the other values.
    ''' </summary>
    Public Property pedido_valor_mercado As String
    Public Property pedido_valor_conveniencia As String
    Public Property pedido_cupom_valor_conveniencia As String
    Public Property pedido_valor_entrega As String
    Public Property pedido_cupom_valor_entrega As String
    Public Property pedido_valor_retirada As String
    Public Property pedido_cupom_valor_retirada As String
    Public Property pedido_total As String
    Public Property pedido_total_corrigido As String

    Public Property pedido_plataforma As String

End Class
End Namespace

' Compares two Base64-encoded, pipe-separated records field by field and reports the first field
' that differs as a 1-based code with a matching text. A different field count gives code 9999
' instead. When everything matches, Code stays 0 and Description stays Nothing. HardDrive is a
' plain holder for a disk's model, type and serial number.
Imports System.Security

Namespace ValidacaoPDV
<ComClass()>
Public Class SegurancaPDV

    Private m_Code As Int32
    Private m_Description As String

    Public Property Code() As Int32
        Get
            Return m_Code
        End Get
        Set(ByVal Value As Int32)
            m_Code = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new SegurancaPDV rather than changing this instance. For example, "a|b|c" against
    ''' "a|b|x" gives Code 3. It returns Nothing if decoding or comparing throws.
    ''' </summary>
    Public Function CompareData(dataCurrency As String, dataSalve As String)
        Try
            Dim oSeguranca As New SegurancaPDV
            Dim aCurrent() = Base64Decode(dataCurrency).Split("|")
            Dim aSalve() = Base64Decode(dataSalve).Split("|")

            ' The upper bounds are compared first, so "a|b" against "a|b|c" gives 9999 without
            ' checking any field.
            If UBound(aCurrent) <> UBound(aSalve) Then
                oSeguranca.Code = 9999
                oSeguranca.Description = DescriptionName(oSeguranca.Code)
            Else
                For cont = 0 To UBound(aCurrent)
                    ' Surrounding spaces are ignored, so " a" and "a" count as equal.
                    If Trim(aCurrent(cont)) <> Trim(aSalve(cont)) Then
                        oSeguranca.Code = cont + 1
                        oSeguranca.Description = DescriptionName(oSeguranca.Code)
                        Exit For
                    End If
                Next
            End If

            Return oSeguranca
        Catch ex As Exception
            CriarLog("Erro ao Comparar Dados: " & ex.Message & "\\" & ex.StackTrace, "SegurancaPDV", "CompareData", False, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Any position other than 1 to 9 or 9999 yields an empty string, so a difference in a tenth
    ''' field has a code but no text.
    ''' </summary>
    Private Function DescriptionName(position As Int32) As String
        Dim _return = ""
        Select Case position
            Case 1
                _return = "Inconsistência CNPJ"
            Case 2
                _return = "Inconsistência CSC"
            Case 3
                _return = "Inconsistência IdToken"
            Case 4
                _return = "Inconsistência Caixa"
            Case 5
                _return = "Inconsistência SerialHD"
            Case 6
                _return = "Inconsistência Série"
            Case 7
                _return = "Inconsistência Numeração NFCe"
            Case 8
                _return = "Inconsistência Faixa Inicial"
            Case 9
                _return = "Inconsistência Faixa Final"
            Case 9999
                _return = "Inconsistência ou troca nas configurações do arquivo CFe"
        End Select
        Return _return
    End Function
End Class

''' <summary>
''' Holds no behaviour of its own, only the three settable values.
''' </summary>
Friend Class HardDrive
    Private _Model As String
    Public Property Model() As String
        Get
            Return _Model
        End Get
        Set(ByVal Value As String)
            _Model = Value
        End Set
    End Property

    Private _Type As String
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal Value As String)
            _Type = Value
        End Set
    End Property

    Private _SerialNo As String
    Public Property SerialNo() As String
        Get
            Return _SerialNo
        End Get
        Set(ByVal Value As String)
            _SerialNo = Value
        End Set
    End Property

End Class
End Namespace

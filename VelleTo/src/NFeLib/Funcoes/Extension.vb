' Shared helper functions with no state of their own. They cover stripping accents from text and
' converting strings and objects to numbers, booleans and dates, where a failed parse gives zero,
' False or Date.MinValue instead of throwing. They also compute and check modulus-10 and
' modulus-11 check digits, page lists, copy property values between objects by reflection, read
' nullable columns from a data reader, and reuse an already open WinForms form. A few methods call
' each other: ValidadeCodeEan and CalculoDV10 first call IsNumeric, and the check-digit routines
' rely on this class's Left and Right.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization

Namespace NFeLib.Funcoes
Public NotInheritable Class Extension
    ''' <summary>
    ''' The only constructor is private, so callers use the class solely through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each accented vowel and Ç is mapped to its plain letter with the same case. Ordinal
    ''' indicators, commas, percent signs, apostrophes and asterisks are deleted. Each Regex.Replace
    ''' works on the result of the previous one.
    ''' </summary>
    Public Shared Function LimparTexto(ByVal strTexto As String) As String
        strTexto = Regex.Replace(strTexto, "[ÁÀÂÃ]", "A")
        strTexto = Regex.Replace(strTexto, "[ÉÈÊ]", "E")
        strTexto = Regex.Replace(strTexto, "[Í]", "I")
        strTexto = Regex.Replace(strTexto, "[ÓÒÔÕ]", "O")
        strTexto = Regex.Replace(strTexto, "[ÚÙÛÜ]", "U")
        strTexto = Regex.Replace(strTexto, "[Ç]", "C")
        strTexto = Regex.Replace(strTexto, "[áàâã]", "a")
        strTexto = Regex.Replace(strTexto, "[éèê]", "e")
        strTexto = Regex.Replace(strTexto, "[í]", "i")
        strTexto = Regex.Replace(strTexto, "[óòôõ]", "o")
        strTexto = Regex.Replace(strTexto, "[úùûü]", "u")
        strTexto = Regex.Replace(strTexto, "[ç]", "c")
        strTexto = Regex.Replace(strTexto, "[ª]", "")
        strTexto = Regex.Replace(strTexto, "[º]", "")
        Return Regex.Replace(strTexto, "[,%'*]", "")
    End Function

    ''' <summary>
    ''' TryParse uses the current culture and sets number to 0 on failure, so empty, Nothing or
    ''' non-numeric text all yield 0.
    ''' </summary>
    Public Shared Function ToInt16(ByVal value As [String]) As Integer
        Dim number As Integer = 0
        Int32.TryParse(value, number)
        Return number
    End Function

    ''' <summary>
    ''' ToString is called on value, so value must not be Nothing; any text that Double.TryParse
    ''' rejects under the current culture gives 0.
    ''' </summary>
    Public Shared Function ToObjectDouble(ByVal value As [Object]) As [Double]
        Dim number As [Double] = 0
        [Double].TryParse(value.ToString(), number)
        Return number
    End Function

    Public Shared Function ToObjectInt32(ByVal value As [Object]) As Integer
        Dim number As Integer = 0
        Int32.TryParse(value.ToString(), number)
        Return number
    End Function

    Public Shared Function ToObjectInt64(ByVal value As [Object]) As [Int64]
        Dim number As [Int64] = 0
        [Int64].TryParse(value.ToString(), number)
        Return number
    End Function

    Public Shared Function ToInt32(ByVal value As [String]) As Integer
        Dim number As Integer = 0
        Int32.TryParse(value, number)
        Return number
    End Function

    Public Shared Function ToInt64(ByVal value As [String]) As [Int64]
        Dim number As [Int64] = 0
        [Int64].TryParse(value, number)
        Return number
    End Function

    ''' <summary>
    ''' Parsing follows the current culture, so "1,5" is read as 1.5 only where the comma is the
    ''' decimal separator.
    ''' </summary>
    Public Shared Function ToDecimal(ByVal value As [String]) As [Decimal]
        Dim number As [Decimal] = New [Decimal]()
        [Decimal].TryParse(value, number)
        Return number
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only "True" or "False" in any letter case, so text like "1" gives
    ''' False.
    ''' </summary>
    Public Shared Function ToBool(ByVal value As [String]) As Boolean
        Dim sboolean As Boolean = False
        [Boolean].TryParse(value, sboolean)
        Return sboolean
    End Function

    Public Shared Function ToDate(ByVal value As Date) As Date
        Return CDate(Format(value.ToString(), "dd/MM/yyyy"))
    End Function

    ''' <summary>
    ''' A failed parse leaves Date.MinValue, which callers can test to detect bad input.
    ''' </summary>
    Public Shared Function ToDateTime(ByVal value As String) As Date
        Dim date1 As Date = Date.MinValue
        Date.TryParse(value, date1)
        Return date1
    End Function

    ''' <summary>
    ''' Both ends are inclusive, e.g. IsBetween(5, 1, 5) is True, and every item gives False when
    ''' start compares greater than end.
    ''' </summary>
    Public Shared Function IsBetween(Of T As IComparable)(item As T, start As T, [end] As T) As Boolean
        Return item.CompareTo(start) >= 0 AndAlso item.CompareTo([end]) <= 0
    End Function

    Public Shared Function IsDate(ByVal value As String) As Boolean
        Dim date1 As Date = Date.MinValue
        ' Trim is called before parsing, so a Nothing value throws, while surrounding spaces are
        ' accepted.
        If Date.TryParse(value.Trim(), date1) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function UltimoDiaMes(ByVal value As Date) As Date
        ' Keeps year and month and drops the time, e.g. 10 Feb 2024 14:00 gives 29 Feb 2024 00:00.
        Return New Date(value.Year, value.Month, Date.DaysInMonth(value.Year, value.Month))
    End Function

    Public Shared Function IsNumeric(ByVal value As String) As Boolean
        Dim number As [Double] = New [Double]()
        ' NumberStyles.Any with a Nothing provider parses in the current culture and accepts
        ' signs, thousands separators, currency symbols, parentheses and exponents; Nothing gives
        ' False.
        Return [Double].TryParse(Convert.ToString(value), Globalization.NumberStyles.Any, Nothing, number)
    End Function

    Public Shared Function ValuesNumeric(ByVal value As String) As String
        Dim numeric As String = String.Empty
        For Each a As Char In value
            ' Char.IsNumber also admits Unicode numeric characters outside 0-9; input without
            ' digits gives an empty string.
            If Char.IsNumber(a) Then
                numeric += a
            End If
        Next

        Return numeric
    End Function

    ''' <summary>
    ''' Extrai uma determinada quantidade de caracteres de uma string.
    ''' </summary>
    ''' <param name="value">String de origem a ser extraída.</param>
    ''' <param name="length">Quantidade de caracteres.</param>
    Public Shared Function Left(ByVal value As String, ByVal length As Integer) As String
        If value.Length < length Then
            Return value
        Else
            Return value.Substring(0, length)
        End If
    End Function

    Public Shared Function Right(ByVal value As String, ByVal length As Integer) As String
        ' length must lie between 0 and value.Length, otherwise Substring throws
        ' ArgumentOutOfRangeException.
        Return value.Substring(value.Length - length, length)
    End Function

    Public Shared Function RoundDecimalLow(ByVal value As [Decimal]) As [Decimal]
        ' Truncates toward zero at two decimals: 2.679 gives 2.67 and -2.679 gives -2.67.
        Return Math.Truncate(value * 100) / 100
    End Function

    Public Shared Function RoundDecimalToIntHigh(ByVal value As [Decimal]) As Integer
        ' Convert.ToInt32 on a Decimal rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
        Return Convert.ToInt32(value)
    End Function

    Public Shared Function RoundDecimalToIntLow(ByVal value As [Decimal]) As Integer
        Return Convert.ToInt32(value)
    End Function

    Public Shared Function RoundDecimal(ByVal value As [Decimal], Optional ByVal tamanho As Integer = 2) As [Decimal]

        ' Math.Round on a Decimal uses half-to-even by default, so 2.345 gives 2.34 and 2.355
        ' gives 2.36.
        Return Math.Round(value, tamanho)
    End Function

    ''' <summary>
    ''' Weights 4,3,2,9,8,7,6,5 repeat from the leftmost digit, e.g. "12" gives 1*4+2*3=10,
    ''' remainder 10, DV 1, result "121"; a non-digit character throws FormatException.
    ''' </summary>
    Public Shared Function ChaveNfe(ByVal chave As String) As String
        Dim soma As Integer = 0
        Dim resto As Integer = 0
        Dim multiplicador As Integer() = {4, 3, 2, 9, 8, 7, 6, 5}
        Dim DV As [Int64] = 0
        For i As Integer = 0 To chave.Length - 1
            soma += multiplicador(i Mod 8) * Integer.Parse(chave.Substring(i, 1))
        Next
        resto = soma Mod 11
        ' Remainders 0 and 1 map to 0, so the appended check digit is always a single character.
        If resto = 0 OrElse resto = 1 Then
            DV = 0
        Else
            DV = 11 - resto
        End If
        Return chave + DV.ToString()
    End Function

    Public Shared Function ValidadeCnpj(ByVal value As String) As Boolean
        Dim mult1 As Integer() = {5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        Dim mult2 As Integer() = {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        value = value.Trim()
        value = value.Replace(".", "").Replace("-", "").Replace("/", "")
        ' Only dots, dashes and slashes are removed, so other spaces or letters change the length
        ' or make Integer.Parse throw.
        If value.Length <> 14 Then Return False
        Dim soma As Integer
        Dim resto As Integer
        Dim digito As [String]
        Dim tempCnpj As [String]
        tempCnpj = value.Substring(0, 12)
        soma = 0
        For i As Integer = 0 To 11
            ' The first check digit comes from the first twelve digits weighted 5 down to 2 and
            ' then 9 down to 2.
            soma += Integer.Parse(tempCnpj(i).ToString()) * mult1(i)
        Next
        resto = soma Mod 11
        If resto < 2 Then
            resto = 0
        Else
            resto = 11 - resto
        End If
        digito = resto.ToString()
        ' The second pass weights the twelve digits plus the first check digit with mult2, which
        ' is mult1 shifted by one position.
        tempCnpj = tempCnpj + digito
        soma = 0
        For i As Integer = 0 To 12
            soma += Integer.Parse(tempCnpj(i).ToString()) * mult2(i)
        Next
        resto = soma Mod 11
        If resto < 2 Then
            resto = 0
        Else
            resto = 11 - resto
        End If
        ' digito now holds both check digits as two characters, and the result is True only if the
        ' cleaned input ends with them.
        digito = digito & resto
        Return value.EndsWith(digito)
    End Function

    Public Shared Function ValidadeCpf(ByVal value As String) As Boolean
        If value.Length <> 11 Then
            Return False
        End If
        Dim numeros As Integer() = Nothing
        Dim soma As Integer = 0
        Dim soma2 As Integer = 0
        Dim dig As Integer = 0
        Dim dig2 As Integer = 0

        Dim cpf As String = value.Trim()
        cpf = cpf.Replace("-", "")
        cpf = cpf.Replace(".", "")
        If cpf.Length <> 11 Then
            Return False
        End If
        ' Sequences of one repeated digit satisfy both check-digit formulas, so they are rejected
        ' here explicitly.
        If cpf.Equals("00000000000") OrElse cpf.Equals("11111111111") OrElse cpf.Equals("22222222222") OrElse cpf.Equals("33333333333") OrElse cpf.Equals("44444444444") OrElse cpf.Equals("55555555555") OrElse cpf.Equals("66666666666") OrElse cpf.Equals("77777777777") OrElse cpf.Equals("88888888888") OrElse cpf.Equals("99999999999") Then
            Return False
        End If
        For Each car As Char In cpf
            If Not Char.IsNumber(car) Then
                Return False
            End If
        Next
        numeros = New Integer(10) {}
        For i As Integer = 0 To cpf.Length - 1
            numeros(i) = Integer.Parse(cpf(i).ToString())
        Next
        ' The loop covers the first nine digits; soma uses weights 10 down to 2 and soma2 uses 11
        ' down to 3, leaving weight 2 for the first check digit, which is added at the next step.
        For i As Integer = 0 To numeros.Length - 3
            soma += numeros(i) * (10 - i)
            soma2 += numeros(i) * (11 - i)
        Next
        dig = soma Mod 11
        If dig < 2 Then
            dig = 0
        Else
            dig = 11 - dig
        End If
        ' If the first check digit fails, the method returns early and the second is never
        ' computed.
        If numeros(9) <> dig Then
            Return False
        End If
        soma2 += dig * 2
        dig2 = soma2 Mod 11
        If dig2 < 2 Then
            dig2 = 0
        Else
            dig2 = 11 - dig2
        End If
        Return numeros(10) = dig2
    End Function

    ''' <summary>
    ''' Example with "96385074": the digits at even indices, 9,3,5,7, sum to 24 and are tripled to
    ''' 72 for an 8-digit code; the odd-index digits 6,8,0 add 14, for a total of 86, giving check
    ''' digit 4, which matches the last character.
    ''' </summary>
    Public Shared Function ValidadeCodeEan(ByVal value As String) As Boolean
        Dim validade As Boolean = False
        If IsNumeric(value) Then
            If value.Length = 8 OrElse value.Length = 13 Then
                Dim par As Integer = 0
                Dim impar As Integer = 0
                Dim total As Integer
                Dim digito As Integer
                For I As Integer = 0 To value.Length - 2
                    If I Mod 2 = 0 Then
                        impar += Integer.Parse(value.Substring(I, 1))
                    Else
                        par += Integer.Parse(value.Substring(I, 1))
                    End If
                Next
                ' For 13-digit codes the odd-index digits take weight 3; for 8-digit codes the
                ' even-index ones do. In both cases the digit just left of the check digit is
                ' tripled.
                If value.Length = 13 Then
                    par = par * 3
                Else
                    impar = impar * 3
                End If
                total = par + impar
                digito = 10 - (total Mod 10)
                ' A total that is already a multiple of ten gives 10, which is mapped to check
                ' digit 0.
                If digito = 10 Then
                    digito = 0
                End If
                validade = digito = Integer.Parse(value.Substring(value.Length - 1, 1))
            End If
        End If
        Return validade
    End Function

    ''' <summary>
    ''' Alternating weights 1 and 3 from the leftmost character; res has twelve slots, so input of
    ''' more than twelve characters throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function DigitValidadorEan13(ByVal value As String) As String
        Dim mult As Integer() = {1, 3, 1, 3, 1, 3, 1, 3, 1, 3, 1, 3}
        Dim res As Integer() = New Integer(11) {}
        Dim soma As Integer = 0
        Dim resultado As Integer = 0
        Dim DV As Integer = 0
        For count As Integer = 0 To value.Length - 1
            ' Subtracting 48, the code of '0', turns a digit character into its value.
            res(count) = mult(count) * (Convert.ToInt16(value(count)) - 48)
        Next

        soma = res.Sum()

        ' resultado becomes the next multiple of ten, divided by ten: 37 gives 4 and check digit
        ' 3, 40 gives 4 and check digit 0, and a sum below ten gives 1.
        If soma Mod 10 <> 0 AndAlso soma > 10 Then
            resultado = soma \ 10 + 1

        ElseIf soma < 10 Then
            resultado = 1
        Else
            resultado = soma / 10
        End If

        DV = (resultado * 10) - soma

        Return DV.ToString()
    End Function

    ''' <summary>
    ''' Weights 2 to 9 repeat from the rightmost digit. For 123 the sum is 3*2+2*3+1*4=16 and
    ''' (16*10) Mod 11 is 6, so it returns 6; a remainder of 10 becomes 0.
    ''' </summary>
    Public Shared Function DigitoModule11(ByVal value As Integer) As Integer
        Dim mult As Integer() = {2, 3, 4, 5, 6, 7, 8, 9, 2, 3, 4, 5, 6, 7,
            8, 9}
        Dim numero As String = value.ToString()
        If numero.Length > 16 Then Throw New Exception("Número não suportado pela função!")
        Dim soma As Integer = 0
        Dim indice As Integer = 0
        For i As Integer = numero.Length - 1 To 0 Step -1
            soma += Convert.ToInt32(numero(i).ToString()) * mult(indice)
            indice += 1
        Next
        Dim resto As Integer = (soma * 10) Mod 11
        If resto >= 10 Then
            resto = 0
        End If
        Return resto
    End Function

    Public Shared Function DigitoModulo11(ByVal value As String) As String
        ' The eight weights are not cycled, so value must have at most eight characters, all of
        ' them digits, or the loop throws.
        Dim mult As Integer() = {2, 3, 4, 5, 6, 7, 8, 9}
        Dim numero As String = value.ToString()
        Dim soma As Integer = 0
        Dim indice As Integer = 0
        For i As Integer = numero.Length - 1 To 0 Step -1
            soma += Convert.ToInt32(numero(i).ToString()) * mult(indice)
            indice += 1
        Next
        Dim resto As Integer = (soma * 10) Mod 11
        If resto >= 10 Then
            resto = 0
        End If
        Return resto.ToString()
    End Function

    ''' <summary>
    ''' Weight 2 falls on the leftmost character; products above 9 lose 9, which equals summing
    ''' their digits. A sum that is a multiple of ten returns 10.
    ''' </summary>
    Public Shared Function DigitoModule10(ByVal strText As String) As Integer
        Dim intPeso As Integer = 2
        Dim intSoma As Integer = 0
        For Each number As Char In strText.ToCharArray()
            Dim intResult As Integer = Convert.ToInt32(number.ToString()) * intPeso
            intSoma += If(intResult > 9, intResult - 9, intResult)
            intPeso = If(intPeso = 2, 1, 2)
        Next
        Return 10 - (intSoma Mod 10)
    End Function

    ''' <summary>
    ''' Weight 2 starts at the rightmost digit, e.g. "123" gives 3*2+2*1+1*2=10, so 10-0=10, which
    ''' becomes 0; empty input returns -1.
    ''' </summary>
    Public Shared Function Modulo10(valor As [String]) As Integer
        If valor.Length = 0 Then
            Return -1
        End If

        Dim multiplicador As Integer = 2
        Dim multi As Integer = 0
        Dim total As Integer = 0
        Dim dividendo As Integer = 0
        Dim resto As Integer = 0

        multiplicador = 2
        multi = 0
        dividendo = valor.Length

        While dividendo >= 1
            multi = Integer.Parse(valor.Substring(dividendo - 1, 1)) * multiplicador

            If multi <= 9 Then
                total += multi
            Else
                ' A product is at most 9*2=18, so adding its two digits covers every case above 9.
                total += Integer.Parse(multi.ToString().Substring(0, 1)) + Integer.Parse(multi.ToString().Substring(1, 1))
            End If
            dividendo -= 1
            multiplicador = If(multiplicador = 2, 1, 2)

        End While

        resto = 10 - (total Mod 10)
        If resto > 9 Then
            resto = 0
        End If
        Return resto
    End Function

    ''' <summary>
    ''' Mid is 1-based and the loop starts at Length, so weight 2 falls on the last character and
    ''' alternates with 1 leftward. Left and Right here bind to this class's helpers, not the
    ''' runtime functions.
    ''' </summary>
    Public Shared Function CalculoDV10(ByVal strNumero As String) As String
        Dim strCalculoDV As String = Nothing
        Dim intMultiplicador As Integer = 0
        Dim intMulti As Integer = 0
        Dim intTotal As Integer = 0
        Dim lngDividendo As Integer = 0
        Dim intResto As Integer = 0
        ' Text that IsNumeric rejects yields an empty string, not a digit.
        If IsNumeric(strNumero) = False Then
            strCalculoDV = [String].Empty
            Return strCalculoDV
        End If
        ' multiplicador...
        intMultiplicador = 2
        lngDividendo = strNumero.Length
        While lngDividendo >= 1
            intMulti = CInt(Mid(strNumero, lngDividendo, 1)) * intMultiplicador
            'Verifica se resultado do multiplicador é maior que 9
            If intMulti > 9 Then
                'Quando a multiplicação é maior que 9 a resposta
                'é a soma dos dígitos desse resultado.
                intMulti = CInt(Left(CStr(intMulti), 1)) + CInt(Right(CStr(intMulti), 1))
            End If
            intTotal = intTotal + intMulti
            'Decrementa o dividendo
            lngDividendo = lngDividendo - 1
            'Inverte o multiplicador
            intMultiplicador = If(intMultiplicador = 2, 1, 2)

        End While
        'Calcula a dezena seguinte
        Dim intDezena As Integer = 0
        If intTotal < 10 Then
            intDezena = 10
        Else
            ' The next ten above the total, e.g. 37 gives 40 and check digit 3.
            intDezena = 10 * (intTotal \ 10 + 1)
        End If
        ' Resto...
        intResto = intDezena - intTotal
        ' A total that is a multiple of ten gives check digit 0.
        If intResto = 10 Then
            strCalculoDV = "0"
        Else
            strCalculoDV = intResto.ToString()
        End If
        Return strCalculoDV
    End Function


  ''' <summary>
  ''' Reads the last 43 characters from right to left, weighting them 2 up to 9 and then starting
  ''' again at 2.
  ''' </summary>
  Public Shared Function CalculaDVCodBarras(ByVal sequencia as String) as Integer
    Dim resultado As Integer = 0
    Dim multiplica As Integer = 0
    Dim calculo As Integer = 0
    Dim soma As Integer = 0
    Dim proximo As Integer = 0
    Dim resto As Integer = 0
    Dim res as Integer = 0
    proximo = 2
    multiplica = 1
    Do 
      ' Right is this class's helper, so Mid of Right(sequencia, k) is the k-th character from the
      ' end; sequencia needs at least 43 characters or Substring throws.
      Dim numerosFatura As String = Mid(Right(sequencia, multiplica), 1, 1)
      If proximo > 9 Then
        proximo = 2
        calculo = 0
      End If
      calculo = CInt(numerosFatura) * proximo
      soma = soma + calculo
      proximo = proximo + 1
      multiplica = multiplica + 1
    Loop While multiplica <= 43

    ' For example, a sum of 110 has remainder 0, giving res 11, and a remainder of 1 gives res 10;
    ' both are reported as digit 1.
    resto = soma Mod 11
    res = 11 - resto

    If res = 10 Or res = 11 then
      resultado = 1
    Else
      resultado = res
    End If

    Return resultado
  End Function

  Public Shared Function DateNow(ByVal value as Date) as Date
    ' The parameter is not used; formatting now as a short date and parsing it back in the current
    ' culture yields today's date at midnight.
    Return Convert.ToDateTime(Date.Now.ToString("d"))
  End Function

  Public Shared Function ComputerName(ByVal value As [String]) as String
    ' The parameter is not used; the name comes from SystemInformation.ComputerName.
    Return System.Windows.Forms.SystemInformation.ComputerName
  End Function


  Public Shared Function PadRightT(Of T)(value As T, length As Integer, Optional padChar As Char = " "c) As String
      ' Strings already at least length long are returned unpadded; a Nothing value throws on
      ' ToString.
      Return value.ToString().PadRight(length, padChar)
  End Function

  Public Shared Function NumberPagesListT(Of T)(lstPagina as IEnumerable (of T), itensPagina as Integer) as Integer
    ' The quotient is rounded by Convert.ToInt32 half to even, so 25 items at 10 per page give 2
    ' and 26 give 3; itensPagina 0 throws DivideByZeroException.
    Return Convert.ToInt32(CDec(lstPagina.Count()) / itensPagina)
  End Function


  Public Shared Function PagesListT(Of T)(lstPagina as IEnumerable (of T), itensPagina as Integer,  page As Integer) as List (of T)
    ' page is 1-based: page 1 skips nothing, and a page past the end gives an empty list.
    Return lstPagina.Skip ((page- 1) * itensPagina).Take (itensPagina).ToList ()
  End Function


  ''' <summary>
  ''' For a List of a reference type this overload matches more closely than the IEnumerable one and
  ''' is chosen by overload resolution.
  ''' </summary>
  Public Shared Function PagesListT(Of T as Class)(lstT as List (of T), itensPagina as Integer, page as Integer) as List (Of T)
    Return lstT.Skip ((page- 1) * itensPagina).Take (itensPagina).ToList ()
  End Function


  Public Shared Function NumberPagesListT(Of T as Class)(lstT as List (of T), itensPagina as Integer) as Integer
    Return Convert.ToInt32(CDec(lstT.Count) / itensPagina)
  End Function

  Public Shared Function CastList(Of T)(obj As Object, type As T) As List(Of T)
      ' The type argument only lets the compiler infer T, and its value is ignored; obj must
      ' really be a List(Of T) or CType throws InvalidCastException.
      Return CType(obj, List(Of T))
  End Function

  Public Shared Function Cast(Of T)(obj As Object, type As T) As T
      Return CType(obj, T)
  End Function

  ''' <summary>
  ''' frm should be a new instance. If a form with the same Name is already open, that form is
  ''' shown, activated and focused, and frm is disposed.
  ''' </summary>
  Public Shared Sub OpenForm(frm as Form)
        Dim f As Form = frm
        f = System.Windows.Forms.Application.OpenForms(frm.Name)
        If f Is Nothing Then
            frm.Show()
            Return
        End If

        frm.Dispose()
        frm = Nothing

        f.Show()
        f.Activate()
        f.Focus()
    End Sub

  ''' <summary>
  ''' Nothing becomes a placeholder chosen by objType: numeric types get a boxed Integer 0, Date
  ''' gets 1 Jan 1900, String gets an empty string and Char a space; other types stay Nothing.
  ''' </summary>
  Public Shared Function ConvertToNull(obj as Object, objType as Type) as Object
      If obj Is Nothing Then
          If objType Is GetType(Decimal) OrElse objType Is GetType(Single) OrElse objType Is GetType(Double) _
              OrElse objType Is GetType(Single) OrElse objType Is GetType(Long) OrElse objType Is GetType(Integer) _
              OrElse objType Is GetType(Int16) OrElse objType Is GetType(Byte) Then
              Return 0
          ElseIf objType Is GetType(Boolean) Then
              Return False
          ElseIf objType Is GetType(Date) Then
              Return New Date(1900, 1, 1)
          ElseIf objType Is GetType(String) Then
              Return String.Empty
          ElseIf objType Is GetType(Char) Then
              Return " "c
          Else
              Return obj
          End If
      Else
          Return obj
      End If
  End Function

    Public Shared Function IsNullableType(ByVal valueType As Type) As Boolean
    ' True only for a closed Nullable(Of X), such as Integer?, not for reference types that also
    ' accept Nothing.
    Return valueType.IsGenericType AndAlso valueType.GetGenericTypeDefinition().Equals(GetType(Nullable(Of )))
  End Function

  ''' <summary>
  ''' DBNull gives the default of T. Other values use Convert.ChangeType for plain types, for
  ''' example widening a column value into T, but a direct cast for Nullable(Of X), because
  ''' ChangeType cannot target Nullable types.
  ''' </summary>
  Public Shared Function GetValueNull(Of T)(reader As IDataReader, columnIndex As Integer) As T
    Dim value As [Object] = reader(columnIndex)
    Dim objType As Type = GetType(T)
    If Not IsDBNull (value) Then
      If Not IsNullableType(objType) Then
        Return CType(Convert.ChangeType(value, objType), T)
      Else
        Return CType(value, T)
      End If
    Else
      Return CType(Nothing, T)
    End If
  End Function

  Public Shared Function ConvertTo(Of T)(text As [Object]) As T
    ' text must implement IConvertible, and conversion uses the current culture.
    Return CType(Convert.ChangeType(text, GetType(T)), T)
  End Function
    
  ''' <summary>
  ''' Copies each public property of classBase into a new T where T has a property of the same name
  ''' and exact type. The copy is shallow, so reference-typed values are shared, and matching target
  ''' properties must be writable.
  ''' </summary>
  Public Shared Function ObjectDerived (Of T As {Class, New},F)(classBase As F) As T
    Dim obj As T = New T ()
    For Each prop As PropertyInfo In classBase.[GetType]().GetProperties().ToList ()
      Dim classDerived As PropertyInfo = GetType (T).GetProperty (prop.Name, prop.PropertyType)
      If classDerived IsNot Nothing Then
        classDerived.SetValue (obj, prop.GetValue (classBase, Nothing), Nothing)
      End If
    Next

    Return obj
  End Function


  ''' <summary>
  ''' Applies the same name-and-type copy to each item, making a new T each time and keeping the
  ''' list order.
  ''' </summary>
  Public Shared Function ListObjectDerived (OF T AS {Class , New},F)(lstBase As list (of F)) As list (of T)
    Dim lst As List (of T) = New List (of T) ()
    For Each item As F In lstBase
      Dim obj As T = New T ()
      For Each prop As PropertyInfo In item.[GetType]().GetProperties().ToList ()
        Dim classDerived As PropertyInfo = GetType (T).GetProperty (prop.Name, prop.PropertyType)
        If classDerived IsNot Nothing Then
          classDerived.SetValue (obj, prop.GetValue (item, Nothing), Nothing)
        End If
      Next
      lst.add (obj)
    Next

    Return lst
  End Function

  ''' <summary>
  ''' Properties are read from classBase's runtime type but written through T, so properties
  ''' declared only on a subclass of T are not copied; the clone is shallow.
  ''' </summary>
  Public Shared Function CloneObject (Of T As {Class, New})(classBase As T) As T
    Dim obj As T = New T ()
    For Each prop As PropertyInfo In classBase.[GetType]().GetProperties().ToList ()
      Dim classClone As PropertyInfo = GetType (T).GetProperty (prop.Name, prop.PropertyType)
      If classClone IsNot Nothing Then
        classClone.SetValue (obj, prop.GetValue (classBase, Nothing), Nothing)
      End If
    Next

    Return obj
  End Function


  ''' <summary>
  ''' Wraps words at about tamanhoLinha characters. For example, with 10, "aaaa bbbb cc dd" becomes
  ''' "aaaa bbbb ", a new line, then "cc dd ", and each word keeps a trailing space.
  ''' </summary>
  Public shared Function QuebrarString(ByVal strTexto as String, ByVal tamanhoLinha as Integer) as String
      Dim itens As List(Of String) = strTexto.Split(" "c).ToList()
      Dim StrCorpo As String = String.Empty
      Dim StrLinha As String = String.Empty
      If itens.Count > 0 Then
          ' Consecutive spaces leave empty entries; iterating a copy lets them be removed from
          ' itens.
          For Each str As String In itens.ToList()
              If str.Length = 0 Then
                  itens.Remove(str)
              End If
          Next

      End If
      For Each word As String In itens
          StrLinha += word
          ' StrLinha concatenates words without spaces, so only word characters count toward
          ' tamanhoLinha.
          If StrLinha.Length < tamanhoLinha Then
              StrCorpo += word + " "
          ElseIf StrLinha.Length = tamanhoLinha Then
              StrCorpo += Environment.NewLine + word + " "
              ' After a break StrLinha restarts empty, so the word that opened the new line does
              ' not count toward it; a word longer than tamanhoLinha is not split.
              StrLinha = String.Empty
          ElseIf StrLinha.Length > tamanhoLinha Then
              StrCorpo += Environment.NewLine + word.Trim + " "
              StrLinha = String.Empty
          End If
      Next
      Return StrCorpo
  End Function


End Class

End Namespace

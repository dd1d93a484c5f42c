/*
 * Builds the issuer (`emit`), recipient (`dest`) and authorized-download (`autXML`) blocks of an
 * NF-e XML document, and sets the document's `Id` attribute, all through a shared `XmlTextWriter`
 * that the caller has positioned. Recipient data comes from the customer register `cg1`, or from
 * the home-delivery table `entrega` when no register row matches. Blank or too-short fields are
 * replaced with fixed placeholder text or values from the company record. For rejected notes with
 * certain status codes, `ValidarRejeicao` rebuilds the access key around the company CNPJ and
 * writes the new key back to two tables and to the file path.
 */
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Xml.Serialization;
using VelleTo;
using EvneNex.DB;

namespace EvneNex.Model
{
  public partial class clsRecriar
  {
    /// <summary>
    /// Writes nothing and returns true when `cpfcnpj` is empty or "0". Otherwise it fills `clsDest`
    /// and writes a `dest` element. The `ref` parameters come back changed: `dtTmp` holds the last
    /// query result and is disposed, `rsTmp` holds the row that was used, `csql` holds the last SQL
    /// text, and `sCEP` holds the cleaned postal code.
    /// </summary>
    private bool Destinatario(int iTPAmb, ref DataTable dtTmp, ref DataRow rsTmp, Empresa clsEmp, ref string csql, ref string sCEP, DataRow rs, clsDadosDest clsDest, XmlTextWriter writer, bool bEntregaDomicilio)
    {
      try
      {
        if (!string.IsNullOrEmpty(rs["cpfcnpj"].ToString()) && rs["cpfcnpj"].ToString() != "0")
        {
          //NT 2015/002 - documento do destinatario alterado
          //o campo CNPJ deverá ser informado com 14 caracteres, sendo que os dígitos que não forem
          //preenchidos (zeros à esquerda) deverão ser informados com zero
          if (rs["cpfcnpj"].ToString().Length == 11)
            csql = "select cg1_cpf,cg1_nome,cg1_end, cg1_compl, cg1_bairro, cg1_cidade, cg1_cep, cg1_uf, cg1_numero, cg1_email, cg1_obsnfs, cg1_ibge, cg1_fone, cg1_celular, cg1_pais, tab_desc as pais from cg1 left join st_pais on cg1.cg1_pais = st_pais.tab_cod where cg1_cpf = " + rs["cpfcnpj"].ToString();
          else
            csql = "select cg1_cgc,cg1_nome,cg1_end, cg1_compl, cg1_bairro, cg1_cidade, cg1_cep, cg1_uf, cg1_numero, cg1_email, cg1_obsnfs, cg1_ibge, cg1_fone, cg1_celular, cg1_pais, tab_desc as pais from cg1 left join st_pais on cg1.cg1_pais = st_pais.tab_cod where cg1_cgc = " + rs["cpfcnpj"].ToString();

          dtTmp = BaseModel.ExecutaQueryDT(csql);

          // When the register has no matching row, the address is read from the `entrega` table
          // instead. That lookup is keyed by till padded to 3 digits, sale date, receipt number
          // padded to 6 digits and series padded to 3 digits.
          if ((bEntregaDomicilio && dtTmp == null) || dtTmp.Rows.Count == 0)
          {
            // Every column is aliased to the `cg1` name so the code below reads both sources the
            // same way. Name, UF and e-mail come back blank, IBGE comes back as 0 and the country
            // is fixed, so those values fall through to the placeholders and lookups below.
            csql = "select '' as cg1_nome, endereco as cg1_end, complemento as cg1_compl, bairro as cg1_bairro, 0 as cg1_ibge, cidade as cg1_cidade, '' as cg1_uf ";
            csql += ", cep as cg1_cep, 1058 as cg1_pais, 'Brasil' as pais, telefone as cg1_fone, celular as cg1_celular, observacao as cg1_obsnfs, numero as cg1_numero, '' as cg1_email";
            csql += " from entrega where caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and dt_venda = '" + Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "'";
            csql += " and cupom = '" + rs["rv"].ToString().PadLeft(6, '0') + "' and serie = " + rs["serie"].ToString().PadLeft(3, '0') + " ";

            dtTmp = BaseModel.ExecutaQueryDT(csql);
          }

          if (dtTmp != null && dtTmp.Rows.Count > 0)
          {
            // Only the last row is kept in `rsTmp`. With several matches, the earlier rows are
            // ignored.
            foreach (DataRow r in dtTmp.Rows)
              rsTmp = r;

            clsDest.sCPFCNPJ = rs["cpfcnpj"].ToString();
            clsDest.sNomeRazao = Util.RemoverAcentos(rsTmp["cg1_nome"].ToString().Trim());
            // Names, streets, districts and countries shorter than 2 characters get placeholder
            // text, so the matching XML elements are never empty.
            if (String.IsNullOrEmpty(clsDest.sNomeRazao) || clsDest.sNomeRazao.Length < 2)
              clsDest.sNomeRazao = "NOME NAO INFORMADO";
            clsDest.sLogradouro = Util.RemoverAcentos(rsTmp["cg1_end"].ToString().Trim());
            if (String.IsNullOrEmpty(clsDest.sLogradouro) || clsDest.sLogradouro.Length < 2)
              clsDest.sLogradouro = "ENDERECO NAO INFORMADO";
            clsDest.sComplemento = Util.RemoverAcentos(rsTmp["cg1_compl"].ToString().Trim());
            if (String.IsNullOrEmpty(clsDest.sComplemento))
              clsDest.sComplemento = "COMPLEMENTO NAO INFORMADO";
            clsDest.sBairro = Util.RemoverAcentos(rsTmp["cg1_bairro"].ToString().Trim());
            if (String.IsNullOrEmpty(clsDest.sBairro) || clsDest.sBairro.Length < 2)
              clsDest.sBairro = "BAIRRO NAO INFORMADO";
            // A stored municipality code is used only if it is numeric and non-zero. Otherwise the
            // code is looked up in `cidades` by city name, and a failed parse leaves `dCodMunIBGE`
            // at 0, which is handled further down.
            if (Util.IsNumeric(rsTmp["cg1_ibge"].ToString()) && Convert.ToDouble(rsTmp["cg1_ibge"]) != 0)
              double.TryParse(rsTmp["cg1_ibge"].ToString(), out clsDest.dCodMunIBGE);
            else
              double.TryParse(DBHelper.LerNome("cidades", "cidade = '" + rsTmp["cg1_cidade"].ToString().Replace("'", "''") + "'", "ibge").ToString().Trim(), out clsDest.dCodMunIBGE);
            clsDest.sNomeMunic = Util.RemoverAcentos(rsTmp["cg1_cidade"].ToString().Trim());
            if (String.IsNullOrEmpty(clsDest.sNomeMunic) || clsDest.sNomeMunic.Length < 2)
              clsDest.sNomeMunic = clsEmp.emp_cidade;
            clsDest.sSiglaUF = rsTmp["cg1_uf"].ToString().Trim();
            // A missing UF is looked up in `cidades` using both the city name and the IBGE code
            // resolved above, so this must run after the municipality steps.
            if (String.IsNullOrEmpty(clsDest.sSiglaUF) || clsDest.sSiglaUF.Length < 2)
              clsDest.sSiglaUF = DBHelper.LerNome("cidades", "cidade = '" + clsDest.sNomeMunic.Replace("'", "''") + "' and ibge = '" + clsDest.dCodMunIBGE.ToString() + "'", "uf").ToString().Trim();
            sCEP = rsTmp["cg1_cep"].ToString().Trim();
            // `ValidaCEP` may rewrite `sCEP` through `ref`. When validation fails the CEP is
            // blanked, and the `CEP` element is then left out below.
            if (Util.ValidaCEP(ref sCEP))
              clsDest.sCEP = sCEP;
            else
              clsDest.sCEP = "";
            clsDest.sCodPaisIBGE = rsTmp["cg1_pais"].ToString().Trim();
            clsDest.sNomePais = Util.RemoverAcentos(rsTmp["pais"].ToString().Trim());
            if (String.IsNullOrEmpty(clsDest.sNomePais) || clsDest.sNomePais.Length < 2)
              clsDest.sNomePais = "PAIS NAO INFORMADO";
            clsDest.sTelefone = Util.RemoverAcentos(rsTmp["cg1_fone"].ToString().Trim().Replace(" ", ""));
            // Phone numbers under 6 characters after removing spaces are discarded. For example,
            // "12 34" becomes "1234" and is dropped.
            if (clsDest.sTelefone.Length < 6)
              clsDest.sTelefone = "";
            clsDest.sCelular = Util.RemoverAcentos(rsTmp["cg1_celular"].ToString().Trim().Replace(" ", ""));
            if (clsDest.sCelular.Length < 6)
              clsDest.sCelular = "";
            clsDest.sObservacao = Util.RemoverAcentos(rsTmp["cg1_obsnfs"].ToString().Trim());
            clsDest.sNumero = rsTmp["cg1_numero"].ToString().Trim().Replace(" ", "");
            if (String.IsNullOrEmpty(clsDest.sNumero))
              clsDest.sNumero = "NUMERO NAO INFORMADO";
            clsDest.sEmail = Util.RemoverAcentos(rsTmp["cg1_email"].ToString().Trim().Replace(" ", ""));

            writer.WriteStartElement("dest");

            // Letters are stripped before measuring. Eleven remaining characters are written as a
            // CPF. Anything else is written as a CNPJ, left-padded with zeros to 14 characters as
            // the comment above requires.
            if (Util.RemoverLetras(rs["cpfcnpj"].ToString()).Length == 11)
              writer.WriteElementString("CPF", Util.RemoverLetras(rs["cpfcnpj"].ToString()));
            else
              writer.WriteElementString("CNPJ", Util.RemoverLetras(rs["cpfcnpj"].ToString()).PadLeft(14, '0'));

            // In environment type 2 the real name is replaced by the fixed test-environment text.
            if (iTPAmb == 2)
              writer.WriteElementString("xNome", "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL");
            else
              writer.WriteElementString("xNome", Util.RemoverAcentos(Util.Left(clsDest.sNomeRazao.Trim(), 60)));
            writer.WriteStartElement("enderDest");
            writer.WriteElementString("xLgr", Util.Left(clsDest.sLogradouro, 60));
            writer.WriteElementString("nro", Util.Left(clsDest.sNumero, 60));
            if (Util.Left(clsDest.sComplemento, 60) != "")
              writer.WriteElementString("xCpl", Util.Left(clsDest.sComplemento, 60));
            writer.WriteElementString("xBairro", Util.Left(clsDest.sBairro, 60));
            // A municipality code still at 0 falls back to the company's own city code.
            if (clsDest.dCodMunIBGE == 0)
              double.TryParse(clsEmp.CidadeIBGE, out clsDest.dCodMunIBGE);
            writer.WriteElementString("cMun", Util.Left(clsDest.dCodMunIBGE.ToString(), 7));
            if (clsDest.sNomeMunic.Length < 2)
              clsDest.sNomeMunic = clsEmp.emp_cidade;
            writer.WriteElementString("xMun", Util.Left(clsDest.sNomeMunic, 60));
            writer.WriteElementString("UF", Util.Left(clsDest.sSiglaUF, 2));
            if (!string.IsNullOrEmpty(clsDest.sCEP) && clsDest.sCEP.Length >= 8)
              writer.WriteElementString("CEP", Util.Left(clsDest.sCEP, 8));
            writer.WriteElementString("cPais", Util.Left(clsDest.sCodPaisIBGE, 4));
            writer.WriteElementString("xPais", Util.Left(clsDest.sNomePais, 60));
            // The `fone` element is always written: the landline first, then the mobile, and
            // finally the constant "999999" when both were discarded.
            if (clsDest.sTelefone != "")
              writer.WriteElementString("fone", Util.Left(clsDest.sTelefone, 14));
            else if (clsDest.sCelular != "")
              writer.WriteElementString("fone", Util.Left(clsDest.sCelular, 14));
            else
              writer.WriteElementString("fone", "999999");
            writer.WriteEndElement();
            // `indIEDest` is always 9 here, for both the full and the short `dest` element.
            writer.WriteElementString("indIEDest", "9");
            if (clsDest.sEmail != "")
              writer.WriteElementString("email", Util.Left(clsDest.sEmail, 60));
            writer.WriteEndElement();
          }
          else
          {
            // With no address data found, `dest` carries only the CPF/CNPJ and `indIEDest`.
            writer.WriteStartElement("dest");

            if (Util.RemoverLetras(rs["cpfcnpj"].ToString()).Length == 11)
              writer.WriteElementString("CPF", Util.RemoverLetras(rs["cpfcnpj"].ToString()));
            else
              writer.WriteElementString("CNPJ", Util.RemoverLetras(rs["cpfcnpj"].ToString()).PadLeft(14, '0'));

            writer.WriteElementString("indIEDest", "9");
            writer.WriteEndElement();
          }

          dtTmp.Dispose();
        }
        return true;
      }
      catch (Exception)
      {
        throw;
      }
    }

    /// <summary>
    /// Returns false, writing nothing, when the `nfeautorizados` table does not exist. If that
    /// table has rows, it writes one `autXML` per row: the element name is the upper-cased `tipo`
    /// and the value is `documento`. Otherwise it falls back to the `NF_E_ACESSO_XML` parameter.
    /// </summary>
    private bool AutXML(Empresa clsEmp, XmlTextWriter writer)
    {
      try
      {
        if (!BaseModel.TabelaExiste("nfeautorizados", null))
          return false;

        string csql = string.Empty;
        using (var cTmp = DBHelper.ConexaoBD(BancoConexao.velrivel))
        {
          csql = "select * from nfeautorizados";
          using (var rs = DBHelper.RecuperaReader(csql, cTmp))
            if (DBHelper.HasRow(rs))
            {
              while (rs.Read())
              {
                writer.WriteStartElement("autXML");
                writer.WriteElementString(rs["tipo"].ToString().ToUpper(), rs["documento"].ToString());
                writer.WriteEndElement();
              }
              return true;
            }
          using (var rs = DBHelper.RecuperaReader(csql, cTmp))
          {
            string sXmlAcesso = DBHelper.LerParametro("NF_E_ACESSO_XML", true, Convert.ToInt16(clsEmp.Emp_Codigo));
            // A trailing ";" is removed so that splitting does not produce an empty code. For
            // example, "12;34;" becomes "12;34".
            if (sXmlAcesso.EndsWith(";"))
              sXmlAcesso = sXmlAcesso.Remove(sXmlAcesso.Length - 1);
            // A parameter value of "0" means no extra authorized parties; the method still returns
            // true.
            if (sXmlAcesso != "0")
            {
              // Each code is quoted, with inner quotes doubled, to build the `IN` list. For
              // example, "12;34" becomes '12','34'.
              string sCadastros = String.Join(",", sXmlAcesso.Split(';').Select(v => "'" + v.Replace("'", "''") + "'"));
              csql = "select cg1_cpf, cg1_cgc from cg1 where cg1_cod in (" + sCadastros + ")";
              using (var rsTmp = DBHelper.RecuperaReader(csql, cTmp))
              {
                if (DBHelper.HasRow(rsTmp))
                  while (rsTmp.Read())
                  {
                    // A CNPJ takes precedence over a CPF. Rows with neither are skipped.
                    if (rsTmp["cg1_cgc"].ToString() != "")
                    {
                      writer.WriteStartElement("autXML");
                      writer.WriteElementString("CNPJ", rsTmp["cg1_cgc"].ToString());
                      writer.WriteEndElement();
                    }
                    else
                      if (rsTmp["cg1_cpf"].ToString() != "")
                      {
                        writer.WriteStartElement("autXML");
                        writer.WriteElementString("CPF", rsTmp["cg1_cpf"].ToString());
                        writer.WriteEndElement();
                      }
                  }
                else
                  return false;
              }
            }
          }
        }
        return true;
      }
      catch (Exception)
      {
        throw;
      }
    }

    /// <summary>
    /// Writes the `emit` block in a fixed element order. Empty street, number, district and city
    /// are replaced with placeholder text. Name, trade name, UF, CEP and CRT are written as stored.
    /// </summary>
    private bool Emitente(Empresa clsEmp, XmlTextWriter writer)
    {
      try
      {
        writer.WriteStartElement("emit");
        writer.WriteElementString("CNPJ", clsEmp.CNPJ.ToString());
        writer.WriteElementString("xNome", clsEmp.emp_razao.ToString());
        writer.WriteElementString("xFant", clsEmp.emp_fantasia.ToString());
        writer.WriteStartElement("enderEmit");
        if (clsEmp.emp_endereco.ToString() != "")
          writer.WriteElementString("xLgr", clsEmp.emp_endereco.ToString());
        else
          writer.WriteElementString("xLgr", "ENDERECO NAO INFORMADO");

        if (clsEmp.emp_numero.ToString() != "")
          writer.WriteElementString("nro", clsEmp.emp_numero.ToString());
        else
          writer.WriteElementString("nro", "NUMERO NAO INFORMADO");

        if (clsEmp.emp_bairro.ToString() != "")
          writer.WriteElementString("xBairro", clsEmp.emp_bairro.ToString());
        else
          writer.WriteElementString("xBairro", "BAIRRO NAO INFORMADO");

        // When the company's municipality code is not numeric or is zero, it is looked up in
        // `cidades` by the company's city name.
        if (!Util.IsNumeric(clsEmp.CidadeIBGE) || Convert.ToDouble(clsEmp.CidadeIBGE) == 0)
          writer.WriteElementString("cMun", DBHelper.LerNome("cidades", "cidade = '" + clsEmp.emp_cidade.ToString().Replace("'", "''") + "'", "ibge").ToString().Trim());
        else
          writer.WriteElementString("cMun", clsEmp.CidadeIBGE.ToString());

        if (clsEmp.emp_cidade.ToString() != "")
          writer.WriteElementString("xMun", clsEmp.emp_cidade.ToString());
        else
          writer.WriteElementString("xMun", "CIDADE NAO INFORMADA");

        writer.WriteElementString("UF", clsEmp.UF.ToString());
        writer.WriteElementString("CEP", clsEmp.emp_cep.ToString());
        writer.WriteEndElement();
        // The state registration is passed through `RemoverAcentos` and `RemoveTelefone` before
        // writing.
        writer.WriteElementString("IE", Util.RemoveTelefone(Util.RemoverAcentos(clsEmp.IE.ToString())));
        writer.WriteElementString("CRT", clsEmp.emp_regime.ToString());
        writer.WriteEndElement();
        return true;
      }
      catch (Exception)
      {
        throw;
      }
    }

    /// <summary>
    /// Writes the `Id` attribute, so the caller must have just opened the element that takes it and
    /// must not have written any child content yet. Normally the attribute is "NFe" plus the given
    /// `chv_nfce`.
    /// </summary>
    private void ValidarRejeicao(ref string chv_nfce, string sLoja, string sDataInicio, ref string PathFile, Empresa clsEmp, ref string csql, DataRow rs, XmlTextWriter writer)
    {
      try
      {
        // Only status 5 rows with return code 213, 236 or 253 get a rebuilt key.
        if (Convert.ToInt32(rs["status_arq"]) == 5)
          if (Convert.ToInt32(rs["wscstat"]) == 213 || Convert.ToInt32(rs["wscstat"]) == 236 || Convert.ToInt32(rs["wscstat"]) == 253)
          {
            // The new key is the first 6 characters of the old key, then the company CNPJ, then
            // old-key characters 20 to 42, which drops the old check digit. A fresh check digit is
            // then appended. With a 14-digit CNPJ this gives 6 + 14 + 23 + 1 = 44 characters.
            chv_nfce = rs["chaveNFe"].ToString().Substring(0, 6) + clsEmp.CNPJ + rs["chaveNFe"].ToString().Substring(20, 23);
            chv_nfce += Util.Calcula_DV(chv_nfce).ToString();
            writer.WriteAttributeString("Id", "NFe" + chv_nfce);
            // The month table name uses month then two-digit year. The log table at 278 uses year
            // then month, with the store number padded to 3 digits.
            csql = "update cydero" + Convert.ToDateTime(sDataInicio).ToString("MM") + Convert.ToDateTime(sDataInicio).ToString("yy") + "_arqs ";
            csql += "set chaveNFe = '" + chv_nfce + "' where loja = " + rs["loja"].ToString() + " and caixa = " + rs["caixa"].ToString() + " and data = '" + Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "' and num_nfce = " + rs["num_nfce"].ToString() + " and rv = " + rs["rv"].ToString() + " and serie = " + rs["serie"].ToString();
            BaseModel.ExecutaQuery(csql, true, true);
            csql = "update log" + sLoja.PadLeft(3, '0') + "cfe" + Convert.ToDateTime(sDataInicio).ToString("yy") + Convert.ToDateTime(sDataInicio).ToString("MM") + " ";
            csql += "set chv_cfe = '" + chv_nfce + "' where caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and dt_doc = '" + Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "' and num_cfe = '" + rs["num_nfce"].ToString() + "' and rv = '" + rs["rv"].ToString().PadLeft(6, '0') + "' and serie = " + rs["serie"].ToString();
            BaseModel.ExecutaQuery(csql, true, true);
            // The file path is rewritten with the new key so that it matches the updated records.
            PathFile = PathFile.Replace(rs["chaveNFe"].ToString(), chv_nfce);
          }
          else
            writer.WriteAttributeString("Id", "NFe" + chv_nfce);
        else
          writer.WriteAttributeString("Id", "NFe" + chv_nfce);
      }
      catch (Exception)
      {
        throw;
      }
    }
  }
}

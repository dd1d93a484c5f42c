/*
 * Calls a transaction service through a COM wrapper, covering starting a sale with customer data,
 * exchanging messages, pre-applying a cart, applying the discount result, cancelling and
 * confirming. Each method creates a fresh wrapper from its ProgID, builds an argument array,
 * invokes a wrapper member by name and turns the returned JSON string into a response object. The
 * class keeps no fields, so the only shared state is what the caller passes by reference: a
 * failure message and an attempt counter, which each call reads and then raises on failure. The
 * start, cancel and confirm calls run ConfigurarInicializacao first, while the message, pre-apply
 * and apply calls use the wrapper directly.
 */
using CyteDor.Entities.Integracao;
using CyteDor.Model.MercaFacil;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Web.Script.Serialization;
using System.Threading.Tasks;
using System.Reflection;
using System.Linq;

namespace CyteDor.Consumer.MercaFacil
{
    /// <summary>
    /// Each call creates a new wrapper object from its ProgID and invokes members by name. Requests
    /// and responses are JSON strings, responses are read with Newtonsoft.Json, and every failure
    /// surfaces as a null result.
    /// </summary>
    public class MercaFacilTransacoesCoreConsumer : DependencyConfigurador
    {
        /// <summary>
        /// Starts the core link and checks it. Returns false only when creating or calling a COM
        /// object throws, and takes Conexao as a prior attempt count that decides whether the first
        /// pass reconfigures.
        /// </summary>
        public bool ConfigurarInicializacao(int Conexao = 0)
        {
            try
            {
                // The Configurador object is created here only to get its runtime type, and a new
                // instance of that type is built inside the background task.
                var configuradorType = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.Startup.Configurador").GetType();
                // Example: with the base directory under C:\, the folders checked are
                // C:\PDVBeltaro\PDVCore\Legacy and C:\Projetos\PDVBeltaro\PDVCore\Legacy.
                var raizDisco = System.IO.Path.GetPathRoot(System.AppDomain.CurrentDomain.BaseDirectory);
                var pathLegacy = System.IO.Path.Combine(raizDisco, "PDVBeltaro\\PDVCore\\Legacy");
                var pathLegacyInterno = System.IO.Path.Combine(raizDisco, @"Projetos\PDVBeltaro\PDVCore\Legacy");
                // True when either legacy folder is present, and then the first pass may skip
                // reconfiguration.
                var estaCasaOuEmpresa = System.IO.Directory.Exists(pathLegacy) || System.IO.Directory.Exists(pathLegacyInterno);
                // Starts as true so that on the first pass the reconfiguration check depends only
                // on the folders and Conexao.
                var comunicacaoValida = true;
                // Counts the reconfigurations started, and the loop condition reads this count to
                // allow at most one retry.
                var contadorConexao = 0;
                // Declared dynamic so that ValidaComunicacao is bound at run time against the
                // wrapper object.
                dynamic mercaFacilCore;

                // Runs at most twice. Example: with no legacy folder and Conexao 0, pass one
                // reconfigures and the counter becomes 1, validation fails, pass two reconfigures
                // again and the counter becomes 2, and the loop ends. With a legacy folder and
                // Conexao 0, the counter stays 0, so a failed validation ends the loop after one
                // pass.
                do
                {
                    // The first pass skips reconfiguration only when a legacy folder exists and
                    // Conexao is 0. Any retry pass, or a caller passing a positive attempt count,
                    // always starts it.
                    if (!estaCasaOuEmpresa || !comunicacaoValida || Conexao > 0)
                    {
                        Util.CriarLog($"MercaFacil Inicia ReConfiguração ConfigurarInicializacaoInterop", "", "", TipoLog: TipoLog.CyteDor);
                        // Started without waiting, so this method does not observe when the
                        // reconfiguration completes or any exception it throws.
                        Task.Run(() =>
                        {
                            // Each background run builds its own configurator, so no instance is
                            // shared between passes.
                            dynamic configurador = Activator.CreateInstance(configuradorType);
                            // The member is invoked with no arguments, and its return value is
                            // ignored.
                            configuradorType.InvokeMember("ConfigurarInicializacaoInterop", BindingFlags.InvokeMethod, null, configurador, null);
                        });
                        contadorConexao++;
                    }
                    // CreateObject throws for an unregistered ProgID, which lands in the catch
                    // below.
                    var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                    // Builds a second instance from the type of the object CreateObject returned,
                    // and validation runs on this new instance.
                    mercaFacilCore = Activator.CreateInstance(typeMercaFacil);
                    // Bound at run time, so the wrapper's result must convert to bool, and a
                    // missing member throws into the catch.
                    comunicacaoValida = mercaFacilCore.ValidaComunicacao();                    
                } while (!comunicacaoValida && contadorConexao == 1);
                // True comes back whatever ValidaComunicacao returned; false comes back only when
                // an exception is thrown.
                return true;
            }
            catch (Exception ex)
            {
                // The exception message and stack trace are joined with "//" into a single log
                // entry.
                Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "ConfigurarInicializacao", TipoLog: TipoLog.CyteDor);
                return false;
            }
        }

        /// <summary>
        /// Sends StartTransaction after the link is configured. It returns the deserialized
        /// response, or null with mensagem set when configuration or the call fails.
        /// </summary>
        public MensageriaResponse IniciarTransacao(DadosIntegracaoCore integracaoEntity, ListIniciaTransacao dadosInicio, ref string mensagem, ref int tentativa)
        {
            try
            {
                Util.CriarLog("MercaFacil Iniciar Configurador", "", "", TipoLog: TipoLog.CyteDor);
                // tentativa is passed as Conexao. After a failed call has raised the counter, the
                // next call that shares it forces reconfiguration on its first pass.
                if (!ConfigurarInicializacao(tentativa))
                {
                    // Here a false result from configuration returns null without raising
                    // tentativa, unlike the catch below.
                    mensagem = "Iniciar Configurador - Falha na comunicação! Favor tentar novamente!";
                    Util.CriarLog($"MercaFacil Iniciar Configurador - Retorno: {mensagem}", "MercaFacilTransacoesCoreConsumer.cs", "IniciarTransacao", TipoLog: TipoLog.CyteDor);
                    return null;
                }

                // A null or empty value, or the literal "0", is sent as an empty string so no
                // placeholder number reaches the service.
                var customer = new Dictionary<string, object>
                {
                    ["document_no"] = string.IsNullOrEmpty(dadosInicio.NumCPF) || dadosInicio.NumCPF == "0" ? "" : dadosInicio.NumCPF,
                    ["phone"] = string.IsNullOrEmpty(dadosInicio.Telefone) || dadosInicio.Telefone == "0" ? "" : dadosInicio.Telefone,
                };

                var json = new JavaScriptSerializer().Serialize(customer);
                // Creates a wrapper separate from the one ConfigurarInicializacao validated, so no
                // object carries over between the two.
                var mercaFacilType = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(mercaFacilType);
                // The unchecked short cast wraps values above 32767, for example 40000 becomes
                // -25536. The dictionary itself is passed, and the order and types must match the
                // wrapper's StartTransaction parameters because the call is resolved by name at
                // run time.
                var args = new object[] { (short)dadosInicio.Filial, dadosInicio.VersaoPDV, customer, dadosInicio.Caixa, dadosInicio.NumRV };
                Util.CriarLog("MercaFacil Envia StartTransaction", "", "", TipoLog: TipoLog.CyteDor);
                // The wrapper result is cast to string, so a non-string return throws and lands in
                // the catch. The JSON is then read into MensageriaResponse.
                var startTransaction = JsonConvert.DeserializeObject<MensageriaResponse>((string)mercaFacilType.InvokeMember("StartTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                // Logs the response as serialized again, so a response that deserialized to null
                // is logged as the text null.
                Util.CriarLog($"MercaFacil IniciarTransacao - Retorno: {JsonConvert.SerializeObject(startTransaction)}", "MercaFacilTransacoesCoreConsumer.cs", "IniciarTransacao", TipoLog: TipoLog.CyteDor);
                return startTransaction;
            }
            catch (Exception ex)
            {
                // Raises the caller's counter and sets the message shown at the till. The
                // exception is logged only from the second failure on: tentativa 0 becomes 1 and
                // is not logged, while 1 becomes 2 and is.
                tentativa = tentativa + 1;
                mensagem = "Iniciar Transação - Falha na comunicação! Favor tentar novamente!";
                // Null is returned after this block, so a null result together with a set mensagem
                // marks a communication failure.
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "IniciarTransacao", TipoLog: TipoLog.CyteDor);
                }
            }
            // Reached only after the catch, because the success path returns inside the try.
            return null;
        }

        /// <summary>
        /// Forwards a message with an id, tag and input to the wrapper's MessageTransaction and
        /// returns the parsed response, or null with mensagem set and tentativa raised on failure.
        /// </summary>
        public MensageriaResponse Mensageria_Request(MensageriaRequest mensageriarequest, int filial, string versaoZenbeZo, ref string mensagem, string caixa, ref int tentativa)
        {
            try
            {
                // Unlike IniciarTransacao, this method does not call ConfigurarInicializacao and
                // depends on the link already being up.
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();

                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);
                // The anonymous type gives the JSON lower-case keys id, tag and input, taken from
                // the property names as written.
                var request = new
                {
                    id = mensageriarequest.Id,
                    tag = mensageriarequest.Tag,
                    input = mensageriarequest.Input
                };
                // The request travels as a JSON string here, while IniciarTransacao passes its
                // customer data as a dictionary object.
                var json = new JavaScriptSerializer().Serialize(request);

                // Argument order is json, filial, version, caixa, which differs from the other
                // wrapper calls and must match MessageTransaction.
                var args = new object[] { json, filial, versaoZenbeZo, caixa };
                // Uses the same string cast and Newtonsoft parsing as IniciarTransacao, so a
                // non-string result ends in the catch.
                var requestMessager = JsonConvert.DeserializeObject<MensageriaResponse>((string)typeMercaFacil.InvokeMember("MessageTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Mensageria_Request - Retorno: {JsonConvert.SerializeObject(requestMessager)}", "MercaFacilTransacoesCoreConsumer.cs", "Mensageria_Request", TipoLog: TipoLog.CyteDor);
                return requestMessager;
            }
            catch (Exception ex)
            {
                // Same counting rule as the other methods: the first failure only counts, and
                // later failures are also logged.
                tentativa = tentativa + 1;
                mensagem = "Mensageria - Falha na comunicação! Favor tentar novamente!";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "Mensageria_Request", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Sends the cart for a pre-apply step and returns the parsed response, or null with
        /// mensagem set on failure. versaoZenbeZo is not part of this request.
        /// </summary>
        public MensageriaResponse Retorno_PreAplay(Carrinho dadosCarrinho, int filial, string versaoZenbeZo, ref string mensagem, ref int tentativa)
        {
            try
            {
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();

                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);
                // store_id is always the fixed text "pdv". When Items is null, the ?. operator
                // makes items null, so the JSON carries items as null and not as an empty list.
                var request = new
                {
                    transaction_id = dadosCarrinho.Transaction_id,
                    store_id = "pdv",
                    items = dadosCarrinho.Items?.Select(item =>
                        new
                        {
                            barCode = item.CodigoBarras,
                            quantity = item.Quantidade,
                            id = item.Codigo,
                            total = item.Total
                        }).ToList()
                };
                // Each item is sent with the keys barCode, quantity, id and total, in the casing
                // written in the anonymous type.
                var json = new JavaScriptSerializer().Serialize(request);

                // PreApplyTransaction takes only the branch and the JSON, with no version
                // argument.
                var args = new object[] { filial, json };
                // The response uses the same MensageriaResponse shape as the start and message
                // calls.
                var retornoPreApply = JsonConvert.DeserializeObject<MensageriaResponse>((string)typeMercaFacil.InvokeMember("PreApplyTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Pre-Apply - Retorno: {JsonConvert.SerializeObject(retornoPreApply)}", "MercaFacilTransacoesCoreConsumer.cs", "Retorno_PreAplay", TipoLog: TipoLog.CyteDor);
                return retornoPreApply;
            }
            catch (Exception ex)
            {
                // A failure raises the shared counter, so a later IniciarTransacao that gets the
                // same variable forces reconfiguration.
                tentativa = tentativa + 1;
                mensagem = "Pre Aplay - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "Retorno_PreAplay", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Asks ApplyTransaction for the transaction's result by id and wraps it in a
        /// DescontoResponse. On failure it returns null and sets mensagem.
        /// </summary>
        public DescontoResponse Resposta_Apply(string idTransacao, int filial, string versaoZenbeZo, ref string mensagem, ref int tentativa)
        {
            try
            {
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();

                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);

                // Argument order is filial, version, id, which ApplyTransaction must accept
                // because the call is bound by name.
                var args = new object[] { filial, versaoZenbeZo, idTransacao };
                // The response is read as Resultado and wrapped, so the caller gets a
                // DescontoResponse whose Result may be null when the response deserializes to
                // null.
                var retornoDesconto = JsonConvert.DeserializeObject<Resultado>((string)typeMercaFacil.InvokeMember("ApplyTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Resposta Apply - Retorno: {JsonConvert.SerializeObject(retornoDesconto)}", "MercaFacilTransacoesCoreConsumer.cs", "Resposta_Apply", TipoLog: TipoLog.CyteDor);
                // A new wrapper object is built even when retornoDesconto is null, so a non-null
                // DescontoResponse does not mean a result came back.
                return new DescontoResponse()
                {
                    Result = retornoDesconto
                };
            }
            catch (Exception ex)
            {
                // The counter rises only on exceptions and not on a null Result.
                tentativa = tentativa + 1;
                mensagem = "Resposta Apply - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "Resposta_Apply", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Cancels a transaction through CancelTransaction after configuring the link, and passes
        /// TipoCancelamento through unchanged.
        /// </summary>
        public RespostaOK Cancelar(int filial, string versaoZenbeZo, string idTransacao, int TipoCancelamento, ref string mensagem, ref int tentativa)
        {
            try
            {

                // Cancelling and confirming restart the link first, so they can run after a long
                // gap in the sale.
                if (!ConfigurarInicializacao(tentativa))
                {
                    mensagem = "Iniciar Configurador - Falha na comunicação! Favor tentar novamente!";
                    Util.CriarLog($"MercaFacil Iniciar Configurador - Retorno: {mensagem}", "MercaFacilTransacoesCoreConsumer.cs", "Cancelar", TipoLog: TipoLog.CyteDor);
                    return null;
                }

                // A new wrapper is created after configuration, in the same way as in
                // IniciarTransacao.
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);

                var args = new object[] { filial, versaoZenbeZo, idTransacao, TipoCancelamento };
                // The response is read as RespostaOK, the same type the confirmation methods
                // return.
                var cancelarResponse = JsonConvert.DeserializeObject<RespostaOK>((string)typeMercaFacil.InvokeMember("CancelTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Cancelar - Retorno: {JsonConvert.SerializeObject(cancelarResponse)}", "MercaFacilTransacoesCoreConsumer.cs", "Cancelar", TipoLog: TipoLog.CyteDor);
                return cancelarResponse;
            }
            catch (Exception ex)
            {
                // This shares the "Cancelar" message text with CancelarFinished, so only the
                // method name in the log tells them apart.
                tentativa = tentativa + 1;
                mensagem = "Cancelar - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "Cancelar", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Confirms a cancellation through ConfirmTransactionCancelled, after the same
        /// configuration step as Cancelar.
        /// </summary>
        public RespostaOK CancelarFinished(int filial, string idTransacao, int TipoCancelamento, ref string mensagem, ref int tentativa)
        {
            try
            {

                // tentativa from earlier failures is passed as Conexao, so a positive count forces
                // reconfiguration on the first pass.
                if (!ConfigurarInicializacao(tentativa))
                {
                    mensagem = "Iniciar Configurador - Falha na comunicação! Favor tentar novamente!";
                    Util.CriarLog($"MercaFacil Iniciar Configurador - Retorno: {mensagem}", "MercaFacilTransacoesCoreConsumer.cs", "CancelarFinished", TipoLog: TipoLog.CyteDor);
                    return null;
                }

                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);

                var args = new object[] { filial, idTransacao, TipoCancelamento };
                // Calls ConfirmTransactionCancelled, a different member from the one used by
                // Cancelar, and passes no version.
                var cancelarResponse = JsonConvert.DeserializeObject<RespostaOK>((string)typeMercaFacil.InvokeMember("ConfirmTransactionCancelled", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                // The log text is the same as in Cancelar, and the method name argument tells the
                // two entries apart.
                Util.CriarLog($"MercaFacil Cancelar - Retorno: {JsonConvert.SerializeObject(cancelarResponse)}", "MercaFacilTransacoesCoreConsumer.cs", "CancelarFinished", TipoLog: TipoLog.CyteDor);
                return cancelarResponse;
            }
            catch (Exception ex)
            {
                tentativa = tentativa + 1;
                mensagem = "Cancelar - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "CancelarFinished", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Confirms a transaction through ConfirmTransaction with the customer document and a
        /// loyalty flag, after configuring the link.
        /// </summary>
        public RespostaOK Confirmar(int filial, string versaoZenbeZo, string idTransacao, string NumCPF, ref string mensagem, bool loyalty, ref int tentativa)
        {
            try
            {
                if (!ConfigurarInicializacao(tentativa))
                {
                    mensagem = "Iniciar Configurador - Falha na comunicação! Favor tentar novamente!";
                    Util.CriarLog($"MercaFacil Iniciar Configurador - Retorno: {mensagem}", "MercaFacilTransacoesCoreConsumer.cs", "Confirmar", TipoLog: TipoLog.CyteDor);
                    return null;
                }
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);

                // NumCPF is passed exactly as received, without the empty-or-"0" blanking that
                // IniciarTransacao applies.
                var args = new object[] { filial, versaoZenbeZo, idTransacao, NumCPF, loyalty };
                // The result is read into RespostaOK and returned without the Complete check that
                // ConfirmarFinished makes.
                var confirmarResponse = JsonConvert.DeserializeObject<RespostaOK>((string)typeMercaFacil.InvokeMember("ConfirmTransaction", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Confirmar - Retorno: {JsonConvert.SerializeObject(confirmarResponse)}", "MercaFacilTransacoesCoreConsumer.cs", "Confirmar", TipoLog: TipoLog.CyteDor);
                return confirmarResponse;
            }
            catch (Exception ex)
            {
                // Sets the same "Confirmar" message text as ConfirmarFinished.
                tentativa = tentativa + 1;
                mensagem = "Confirmar - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "Confirmar", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Finishes a confirmation through ConfirmTransactionFinished, adding nrv and caixa, and
        /// returns the response only when it reports Complete.
        /// </summary>
        public RespostaOK ConfirmarFinished(int filial, string idTransacao, string NumCPF, ref string mensagem, bool loyalty, ref int tentativa, string nrv, string caixa)
        {
            try
            {
                if (!ConfigurarInicializacao(tentativa))
                {
                    mensagem = "Iniciar Configurador - Falha na comunicação! Favor tentar novamente!";
                    Util.CriarLog($"MercaFacil Iniciar Configurador - Retorno: {mensagem}", "MercaFacilTransacoesCoreConsumer.cs", "ConfirmarFinished", TipoLog: TipoLog.CyteDor);
                    return null;
                }
                var typeMercaFacil = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(typeMercaFacil);

                // nrv and caixa come last in the array, after the order the method's parameters
                // are declared in, which ConfirmTransactionFinished must match.
                var args = new object[] { filial, idTransacao, NumCPF, loyalty, nrv, caixa };
                var confirmarResponse = JsonConvert.DeserializeObject<RespostaOK>((string)typeMercaFacil.InvokeMember("ConfirmTransactionFinished", BindingFlags.InvokeMethod, null, mercaFacilCore, args));
                Util.CriarLog($"MercaFacil Confirmar - Retorno: {JsonConvert.SerializeObject(confirmarResponse)}", "MercaFacilTransacoesCoreConsumer.cs", "ConfirmarFinished", TipoLog: TipoLog.CyteDor);
                // An incomplete confirmation returns null like a failure but leaves mensagem
                // unchanged. If the response deserializes to null, reading Complete throws and the
                // catch treats it as a communication failure.
                if (!confirmarResponse.Complete)
                {
                    // Returning here leaves tentativa unchanged, so an incomplete confirmation
                    // does not push the next call into forced reconfiguration.
                    return null;
                }
                return confirmarResponse;
            }
            catch (Exception ex)
            {
                // This catch also handles the exception thrown when Complete is read on a null
                // response.
                tentativa = tentativa + 1;
                mensagem = "Confirmar - Falha na comunicação! Favor tentar novamente";
                if (tentativa > 1)
                {
                    Util.CriarLog(ex.Message + "//" + ex.StackTrace, "MercaFacilTransacoesCoreConsumer.cs", "ConfirmarFinished", TipoLog: TipoLog.CyteDor);
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the result of a forced ConfigurarInicializacao. Because that method returns true
        /// whenever nothing throws, a true result here does not show that validation passed.
        /// </summary>
        public bool IniciarConfiguracaoCore()
        {
            try
            {
                // Passing 1 forces reconfiguration on the first pass.
                if (!ConfigurarInicializacao(1))
                {
                    return false;
                }
                var customer = new Dictionary<string, object>
                {
                    ["document_no"] = "",
                    ["phone"] = "",
                };

                var json = new JavaScriptSerializer().Serialize(customer);
                var mercaFacilType = Microsoft.VisualBasic.Interaction.CreateObject("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper").GetType();
                var mercaFacilCore = Activator.CreateInstance(mercaFacilType);
                var args = new object[] { (short)1, 1, customer, 1, 1 };
                return true;
            }
            catch (Exception)
            {
                // Any exception gives false and, unlike ConfigurarInicializacao, nothing is logged
                // here.
                return false;
            }
        }
    }
}
